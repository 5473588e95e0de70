' Sends ESC/POS command sequences to a receipt printer handle to print one barcode or QR code,
' chosen by a type code and built from a store code, a check amount and a check number, and also
' looks a printer name up in a device list. EscBarCode always begins by resetting and centring the
' printer. One Select Case branch then sets the barcode geometry, builds the data string and sends
' it, and every path that finishes without error ends with a three-line feed and another reset.
' Some branches also read shared state: gvCustApp, gOPDate, gPOSID, and the connection gCnt for
' the quantity query. Option Compare Text makes the type-code matching and the "=" string tests
' case-insensitive.
Option Compare Text
Imports ADODB
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    '------------------------------------------
    Private Sub EscBarCode(ByVal phPrinter As IntPtr, ByVal pvBarCodeType As String, ByVal pvStoreCode As String, ByVal psCheckAmt As String, ByVal pvCheckNo As String)
        ' Any runtime error, including a failing query or an out-of-range Mid, jumps to
        ' ErrorHandler. That path skips the closing feed and reset, so the printer keeps whatever
        ' modes the branch had set.
        On Error GoTo ErrorHandler
        ' Holds the QR command bytes built for the SK4 type before they are written raw to the
        ' printer.
        Dim BarSetMaxLen As Byte()

        Dim n As Integer
        Dim rs As FitsRS
        Dim Code As String

        Dim vBarCode As String = ""
        Dim vCode39 As String, vCode As String = "", Chk As String, i As Integer, j As Integer

        Code = ""
        Chk = ""
        Dim vCheckAmt = psCheckAmt
        Dim v1, v2, v3

        Dim vStoreCode As String = pvStoreCode
        ' ESC @ re-initialises the printer so that modes left by earlier output do not change this
        ' barcode. The short pause comes before the next command is sent.
        vBarCode = ESC & "@"
        EscP_Text(phPrinter, vBarCode)
        Pause(0.1)
        vBarCode = ESC & "a" & Chr(1)        ' Alignment
        EscP_Text(phPrinter, vBarCode)

        ' A type code that matches no case prints nothing here, but the closing three-line feed
        ' and reset still run. Matching ignores case, so "qr3" selects QR3.
        Select Case pvBarCodeType
            Case "QR3"
                ' QR3 data starts with the store code fitted to 15 characters. Every space in the
                ' result, padding or not, is then turned into "0".
                vCode39 = FixLenLeft(vStoreCode, 15)
                vCode39 = Replace(vCode39, " ", "0")
                ' The six-character suffix depends on the global customer setting, and any value
                ' other than LYSG gets CA0001.
                Select Case gvCustApp
                    Case "LYSD"
                        vCode39 = vCode39 & "CA0001"
                    Case "LYSG"
                        vCode39 = vCode39 & "CA0002"
                    Case Else
                        vCode39 = vCode39 & "CA0001"
                End Select
                ' The amount is fitted to seven digits and followed by the fixed "11". When the
                ' helpers return their stated widths, the payload is 15+6+7+2 = 30 characters.
                vCode39 = vCode39 & FixLenRightWith0(vCheckAmt, 7)
                vCode39 = vCode39 & "11"
                ' ESC_QRCode_CMD returns a byte array, so it goes through EscP_Bytes rather than
                ' the text path used for the plain commands.
                EscP_Bytes(phPrinter, ESC_QRCode_CMD(50, 8, Asc("1"), vCode39))
                vBarCode = vbLf
                EscP_Text(phPrinter, vBarCode)
                ' The QR branches feed and reset on their own. Because the common tail after End
                ' Select also runs, they get two lines plus three more.
                vBarCode = ESC & "d" & Chr(2)
                EscP_Text(phPrinter, vBarCode)    'Feed paper 2 lines
                vBarCode = ESC & "@"
                EscP_Text(phPrinter, vBarCode)
                Pause(0.1)

            Case "QR2"

                vBarCode = ESC & "a" & Chr(1)        ' Alignment
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ESC & "!" & Chr(48)        ' Print font E-Bold, C-Bold, D-double width, B-double Height, A-Font B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = vbFS & "!" & Chr(12)        ' Print font E-Bold, C-Bold, D-double width, B-double Height, A-Font B
                EscP_Text(phPrinter, vBarCode)
                ' QR2 uses the raw store code and the raw amount, separated by a comma and with no
                ' padding.
                vCode39 = "Q+A#" & pvStoreCode & "," & vCheckAmt
                EscP_Bytes(phPrinter, ESC_QRCode_CMD(50, 8, Asc("1"), vCode39))
                vBarCode = vbLf
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ESC & "!" & Chr(0)        ' Print font E-Bold, C-Bold, D-double width, B-double Height, A-Font B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = vbFS & "!" & Chr(0)        ' Print font E-Bold, C-Bold, D-double width, B-double Height, A-Font B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ESC & "d" & Chr(2)
                EscP_Text(phPrinter, vBarCode)    'Feed paper 2 lines
                vBarCode = ESC & "@"
                EscP_Text(phPrinter, vBarCode)
                Pause(0.1)
            Case "IFG"      'ITF BarCode Specification P.60
                ' The standard linear setup is GS h for bar height, GS w for module width, GS H
                ' for where the human-readable digits go and GS f for their font. Most linear
                ' branches repeat this block with their own height and width.
                vBarCode = GS & "h" & Chr(88)        ' 35 Barcode with Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                ' The "P" test ignores case. For a check number containing P, everything from
                ' character 9 is kept; otherwise the 4 characters from position 7 are kept. For
                ' example, "ABCDEF1234" gives "1234".
                If InStr(1, pvCheckNo, "P", CompareMethod.Text) > 0 Then
                    Chk = Mid(pvCheckNo, 9)
                Else
                    Chk = Mid(pvCheckNo, 7, 4)
                End If
                ' Hyphens become zeros so the extracted piece stays numeric before padding to five
                ' digits.
                Chk = Replace(Chk, "-", "0")
                vCode = "A+" & pvStoreCode & FixLenRightWith0(Chk, 5)
                v3 = FixLenRightWith0(vCheckAmt, 7)
                ' GS k with m=4 prints Code39 data ended by a NUL. The seven-digit amount v3
                ' follows the store and check digits directly.
                vBarCode = GS & "k" & Chr(4) & vCode & v3 & Chr(0)
                EscP_Text(phPrinter, vBarCode)

            Case "SK4"
                ' The SK4 code is "1", the store code as 13 digits, then the amount twice as 8
                ' digits each, which makes 30 digits. The check digit added next makes 31.
                vCode = "1" & FixLenRightWith0(vStoreCode, 13) & FixLenRightWith0(vCheckAmt, 8) & FixLenRightWith0(vCheckAmt, 8)

                ' The check digit weights odd positions by 1 and even positions by 3. The digit is
                ' whatever brings that total up to the next multiple of ten, and a remainder of
                ' zero gives "0".
                i = 0 : j = 0
                For n = 1 To Len(vCode)
                    Chk = Mid(vCode, n, 1)
                    If n Mod 2 = 1 Then
                        i = i + Val(Chk)
                    Else
                        j = j + Val(Chk)
                    End If
                Next
                Chk = CStr(i + j * 3)
                Chk = 10 - (Val(Chk) Mod 10)
                If Val(Chk) = 10 Then
                    Chk = "0"
                End If
                vCode = vCode & Chk

                ' The check number with hyphens replaced by zeros and fitted to 18 digits goes
                ' into the QR after a semicolon. It is also printed as text below the code.
                v1 = Replace(pvCheckNo, "-", "0")
                v1 = FixLenRightWith0(v1, 18)
                vCode39 = "A+" & vCode & ";" & v1
                BarSetMaxLen = ESC_QRCode_CMD(50, 6, Asc("1"), vCode39)
                EscP_Bytes(phPrinter, BarSetMaxLen)
                vBarCode = ""
                ' EscP_Line with an empty string only advances one line, so the readable check
                ' number sits between two blank lines.
                EscP_Line(phPrinter, vBarCode)
                vBarCode = v1
                EscP_Line(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "CSA"           '條碼列印 "A" Parameter Printing
                ' CSA has no prefix: the store code fitted to 6 characters, the amount fitted to 6
                ' digits and a trailing "0".
                vCode = FixLenLeft(vStoreCode, 6) & FixLenRightWith0(vCheckAmt, 6) & "0"
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)

                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)        ' Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "CS9"        '95 CODE printing
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(2)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                'Print Check Amt.
                vCode = Format(vCheckAmt, "0000000")
                ' Format pads the amount with leading zeros to at least seven digits. A longer
                ' amount is kept whole, so the barcode grows.
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)        'Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "CS8"        '80 CODE printing
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(2)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)

                'Get Qty
                Dim vQty As Object = 1
                ' The query adds up the quantities of the lines that refer to this check number.
                ' Lines with a negative price are left out of the count.
                vSQL = "SELECT sum(i.Qty) as Qty "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
                vSQL = vSQL & "   AND i.Price >= 0 "
                rs = New FitsRS(gCnt.Execute(vSQL))
                ' An aggregate query returns one row even when no lines match, so the default of 1
                ' is replaced by whatever that row yields.
                If Not rs.EOF Then vQty = Val(rs("Qty") & "")

                'Print Check Amt.
                vBarCode = GS & "k" & Chr(73) & Chr(10) & "{A" & Format(vCheckAmt, "0000") & Chr(13) & Format(vQty, "000")
                ' This GS k form (m=73) takes a length byte instead of a NUL. The 10 counts "{A",
                ' four amount digits, the Chr(13) and three quantity digits, so it matches only
                ' when the amount and quantity format to exactly those widths.
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "SGB"        ' "B" Parameter Printing
                vBarCode = GS & "h" & Chr(88)        ' 35 Barcode with Option B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)

                ' An empty store code is replaced by "000", so the code still starts with "A+", a
                ' store field, six amount digits and "000".
                If vStoreCode = "" Then vCode = "A+000" & FixLenRightWith0(vCheckAmt, 6) & "000" Else vCode = "A+" & vStoreCode & FixLenRightWith0(vCheckAmt, 6) & "000"
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "SG1"        '35 Code printing
                vBarCode = GS & "h" & Chr(88)        ' 35 Barcode with Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)

                ' SG1 has no prefix and only five amount digits. The store code is used as given.
                vCode = "" & pvStoreCode & FixLenRightWith0(vCheckAmt, 5)
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "SCB"        '"B" CODE printing
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(2)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                'Print Check Amt.
                vCode = Format(vCheckAmt, "000000")
                ' The data actually sent is the store code followed by the amount fitted to six
                ' digits.
                vCode = pvStoreCode & FixLenRightWith0(vCheckAmt, 6)
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "TMC"       '"B" CODE printing
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(2)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                'Print Check Amt.
                vCode = Format(vCheckAmt, "000000")
                ' TMC prints only the amount, zero-padded to at least six digits, with no store
                ' code.
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)        'Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "SKM", "SK2", "SKA", "SK3"       '"L" Parameter Printing (No F/L)
                vBarCode = GS & "h" & Chr(88)        ' Barcode Height (88=Default)(20-255) with Option L
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)        ' Width Multifactor (1-2-3) with Option L
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options L
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)

                ' These four types share the geometry above and differ only in the prefix: "A+"
                ' for SKM and SK2, "K2" for SK3, and none for SKA. Every one adds a seven-digit
                ' amount.
                Select Case pvBarCodeType
                    Case "SKM", "SK2"       ' Add A+
                        vCode = "A+" & pvStoreCode & FixLenRightWith0(vCheckAmt, 7)
                    Case "SK3"       ' Add K2
                        vCode = "K2" & pvStoreCode & FixLenRightWith0(vCheckAmt, 7)
                    Case "SKA"       '"A" CODE printing
                        vCode = "" & pvStoreCode & FixLenRightWith0(vCheckAmt, 7)
                End Select
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "SKB"        '"6" Parameter Printing
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(2)        ' 3-2-1, Width (1~6), Option B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options B
                EscP_Text(phPrinter, vBarCode)
                ' The length byte 14 counts "{A", up to seven store characters, the Chr(13) and
                ' four amount digits. It fits only a store code of at least seven characters and
                ' an amount of exactly four digits.
                vBarCode = GS & "k" & Chr(73) & Chr(14) & "{A" & Mid(pvStoreCode, 1, 7) & Chr(13) & Format(vCheckAmt, "0000")
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "SKS"       '"S" CODE printing Parameter 
                vBarCode = GS & "h" & Chr(88)        ' 35 Barcode with Option S
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                ' SKS encodes only the amount, zero-padded to at least five digits.
                vCode = Format(vCheckAmt, "00000")
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)        ' Parameter printing in the case of the amount
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "CS4"          '"N" CODE printing
                ' The CS4 layout is the store code as 9 digits, "01", the amount as 6 digits and
                ' "00", giving 19 digits before its check digit.
                vCode = FixLenRightWith0(vStoreCode, 9) & _
                    "01" & FixLenRightWith0(vCheckAmt, 6) & _
                    "00"
                i = 0 : j = 0
                For n = 1 To Len(vCode)
                    Chk = Mid(vCode, n, 1)
                    If n Mod 2 = 1 Then
                        i = i + Val(Chk)
                    Else
                        j = j + Val(Chk)
                    End If
                Next
                ' Here the check digit is the absolute difference of the odd-position and
                ' even-position sums, taken mod 10. For store 000000123 and amount 000150, the odd
                ' sum is 6 and the even sum is 7, so the digit is 1.
                Chk = Math.Abs(i - j) Mod 10
                vCode = vCode & Chk
                ' As in IFG, the P test picks the start position, but here the whole remainder of
                ' the check number is kept.
                If InStr(1, pvCheckNo, "P", CompareMethod.Text) > 0 Then
                    Chk = Mid(pvCheckNo, 9)
                Else
                    Chk = Mid(pvCheckNo, 7)
                End If
                ' Only one leading non-digit is dropped. Val then reads the digits that follow and
                ' stops at the next non-digit.
                If Not IsNumeric(Mid(Chk, 1, 1)) Then Chk = Mid(Chk, 2)
                v2 = Val(Chk)
                ' The second barcode is the operating date as yyMMdd, the last two characters of
                ' gPOSID and the check number as 8 digits. A gPOSID shorter than two characters
                ' makes Mid fail and sends control to ErrorHandler.
                v1 = Format(gOPDate, "yyMMdd") & Mid(gPOSID, Len(gPOSID) - 1, 2) & FixLenRightWith0(v2, 8)
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)

                vBarCode = vCode
                vBarCode = GS & "k" & Chr(4) & vBarCode & Chr(0)        ' Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)
                vBarCode = v1
                ' A blank line separates the two CS4 barcodes, and the second one uses the same
                ' Code39 settings as the first.
                vBarCode = GS & "k" & Chr(4) & vBarCode & Chr(0)        ' Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)

            Case "CS5"        '"5" CODE printing
                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(2)        ' 3-2-1, Width (1~6), Option B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options B
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                'Print Check Amt.
                vCode = Format(vCheckAmt, "0000")
                vBarCode = GS & "k" & Chr(4) & vCode & Chr(0)        'Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)
                vBarCode = ""
                EscP_Line(phPrinter, vBarCode)

            Case "CS7"          '"7" CODE printing
                ' The CS7 code is "2", the store code as 5 digits and the amount as 6 digits,
                ' which makes 12 digits.
                vCode = "2" & FixLenRightWith0(pvStoreCode, 5) & FixLenRightWith0(vCheckAmt, 6)
                i = 0 : j = 0
                For n = 1 To Len(vCode)
                    Chk = Mid(vCode, n, 1)
                    If n Mod 2 = 1 Then
                        i = i + Val(Chk)
                    Else
                        j = j + Val(Chk)
                    End If
                Next
                ' This is the same 1/3 weighting as SK4. For "212345000150", the odd sum is 13 and
                ' the even sum is 10, so 13+30 = 43 and the check digit is 10-3 = 7. A total
                ' ending in 0 gives 10, which the next test turns into "0".
                Chk = CStr(i + j * 3)
                Chk = 10 - (Val(Chk) Mod 10)
                If Val(Chk) = 10 Then
                    Chk = "0"
                End If
                vCode = vCode & Chk

                vBarCode = GS & "h" & Chr(80)        ' 35 Barcode Bottom, Hight(0-255), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "w" & Chr(1)        ' 3-2-1, Width (1~6), Option A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "H" & Chr(2)        ' Bottom=2, Top=3, Options A
                EscP_Text(phPrinter, vBarCode)
                vBarCode = GS & "f" & Chr(49)
                EscP_Text(phPrinter, vBarCode)
                vBarCode = vCode
                vBarCode = GS & "k" & Chr(4) & vBarCode & Chr(0)        ' Code39 Barcode Printing
                EscP_Text(phPrinter, vBarCode)

        End Select

        ' Every branch that finishes without error ends here with a three-line feed and a reset.
        ' The printer is then back to default for whatever follows.
        vBarCode = ESC & "d" & Chr(3)
        EscP_Text(phPrinter, vBarCode)    'Feed paper 3 lines
        vBarCode = ESC & "@"
        EscP_Text(phPrinter, vBarCode)

ExitProc:
        ' On Error Resume Next stops the exit path from raising a second error.
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ' The error is reported under a fixed routine name, and the routine then leaves through
        ' ExitProc.
        ErrorProc("frmTM88II_EscBarCode")
        GoTo ExitProc
        Resume Next
    End Sub

    '-----------------------------------
    Function IsPrinterInstalled(ByVal pvPrinter)
        ' Returns True when the given name equals one entry in vsp's device list. It stops at the
        ' first match.
        On Error GoTo ErrorHandler
        Dim i As Integer
        ' Stays False when nothing matches, when the list is empty and when an error occurs while
        ' reading the list.
        IsPrinterInstalled = False
        ' The device indices run from 0 to NDevices-1, so a count of zero skips the loop.
        For i = 0 To vsp.NDevices - 1
            If vsp.Devices(i) = pvPrinter Then
                IsPrinterInstalled = True
                Exit For
            End If
        Next i

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' An error during the scan is reported, and the function still returns normally with its
        ' current value.
        ErrorProc("IsPrinterInstalled")
        GoTo ExitProc
        Resume Next
    End Function

End Class
