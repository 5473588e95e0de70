' Exports menu data from the database to JSON files, offers helpers that turn any recordset into
' JSON, and holds a character substitution map for optional Japanese conversion. Menu2JSON runs
' three queries on the shared connection goFC and passes each recordset to a writer that streams a
' JSON array of string-valued objects to a UTF-8 file. The conversion functions read mUnicodeMap,
' which JPCode_Init must fill first. While the map is empty they return their input unchanged.
' Option Compare Text makes the module's string comparisons case-insensitive, so psJPConv "y"
' counts as "Y", but Dictionary key lookups stay ordinal.
Option Compare Text

Module FitsDB

    ''' <summary>
    ''' Shared connection that Menu2JSON queries, so it must be open before Menu2JSON is called.
    ''' </summary>
    Public goFC As FitsConnection
    ''' <summary>
    ''' Keys are the second comma field of each line of the code file and values are single decoded
    ''' characters. JPCode_Init replaces this map, and the three conversion functions only read it.
    ''' </summary>
    Private mUnicodeMap As New Dictionary(Of String, String)

    ''' <summary>
    ''' Writes MenuType.json, MenuItem.json and MenuNote.json into the folder psFilePath,
    ''' overwriting existing files. An error in any step is logged and skips every later step, and
    ''' the writers' Boolean results are not checked.
    ''' </summary>
    Public Sub Menu2JSON(ByVal psFilePath As String, ByVal psJPConv As String)
        On Error GoTo ErrorHandler
        ' First Push Menu Data into JSON
        Dim loRST As FitsRS
        Dim lsKey As String = ""
        Dim lsCont As String = ""

        ' Type
        vSQL = "select TypeNo, TypeName, Price1Cap, Price2Cap, Price3Cap, Remark "
        vSQL = vSQL & "from MenuType where TypeNo < 900 "
        ' In SQL, NOT (remark = 'IX') is unknown for a NULL remark, so rows with NULL remark are
        ' dropped as well as 'IX' rows.
        vSQL = vSQL & "  and not ( remark = 'IX' ) "
        ' The two excluded type names are passed through bmBase._T before quoting, so the filter
        ' matches whatever text that lookup returns.
        vSQL = vSQL & " and TypeName <> " & bmBase.QuotStr(bmBase._T("非折扣類", ""), False)
        vSQL = vSQL & " and TypeName <> " & bmBase.QuotStr(bmBase._T("券類", ""), False)
        vSQL = vSQL & "order by TypeNo "
        loRST = goFC.Execute(vSQL, 0)
        Menu2JSON_MenuType(loRST, psFilePath & "\MenuType.json", psJPConv)

        ' Item
        vSQL = "select TypeNo, ItemNo, ItemName, ItemType, Price1, Price2, Price3, "
        vSQL = vSQL & "KPtype, CtrlFlag, ItemCode, ImgFile, Remark, AvailTime, OpenCode "
        vSQL = vSQL & " FROM MENUITEM "
        vSQL = vSQL & "where itemno < 900 "
        vSQL = vSQL & "order by typeno, itemno "
        loRST = goFC.Execute(vSQL, 0)
        Menu2JSON_MenuItem(loRST, psFilePath & "\MenuItem.json", psJPConv)

        ' Note
        vSQL = "select Typeno, ListNo, ItemNote, Remark, "
        ' Every note row carries a constant empty "value" field, which the writer emits as
        ' "value":"".
        vSQL = vSQL & " '' as value "
        vSQL = vSQL & "from menunote "
        vSQL = vSQL & "where itemnote <> '' "
        vSQL = vSQL & "Order By  typeno, listno "
        loRST = goFC.Execute(vSQL, 0)
        Menu2JSON_MenuNote(loRST, psFilePath & "\MenuNote.json", psJPConv)

ExitHandler:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        bmBase.ErrorSave("Menu2JSON", "")
        Resume ExitHandler
        Resume Next
    End Sub

    ''' <summary>
    ''' Streams the recordset as a JSON array, one object per row keyed by field name, and leaves
    ''' the recordset at EOF. Every value is trimmed and quoted as a string, including numeric
    ''' columns. An empty recordset gives "[]". Returns True only when the closing bracket was
    ''' written.
    ''' </summary>
    Function Menu2JSON_MenuType(ByRef pRST As FitsRS, ByVal psFileName As String, ByVal psJPConv As String) As Boolean
        On Error GoTo ErrorHandler

        Dim liJ As Integer
        Dim liI As Integer
        Dim lbOK As Boolean = False
        Dim lWSC As System.IO.StreamWriter
        Dim lsTmp2 As String
        Dim lsTmp As String
        Dim lsTmp3 As String
        ' Write Data
        lWSC = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        liJ = 0
        lsTmp3 = ""
        lsTmp = "["
        lWSC.Write(lsTmp)
        liJ = 0
        Do While Not pRST.EOF
            If liJ = 0 Then
                lsTmp = "{"
            Else
                lsTmp = ",{"
            End If
            lsTmp2 = ""
            For liI = 0 To pRST.FieldCount - 1
                If liI = 0 Then
                    lsTmp = lsTmp & ""
                Else
                    lsTmp = lsTmp & ","
                End If
                lsTmp3 = Trim(pRST(liI))
                Select Case UCase(pRST.FieldName(liI))
                    Case "TYPENAME"
                        ' TypeName and Remark are the only fields converted, and only when
                        ' psJPConv is "Y".
                        If psJPConv = "Y" Then
                            lsTmp3 = JPConv_B2J(lsTmp3)
                        End If
                    Case "TYPENO"
                        lsTmp2 = "TYPENO_" & lsTmp3
                    Case "REMARK"
                        If psJPConv = "Y" Then
                            lsTmp3 = JPConv_B2J(lsTmp3)
                        End If
                End Select
                lsTmp = lsTmp & QuotJSON(pRST.FieldName(liI)) & ":" & QuotJSON(lsTmp3)
            Next
            liJ = liJ + 1
            lsTmp = lsTmp & "}"
            lWSC.Write(lsTmp)
            pRST.MoveNext()
        Loop
        lsTmp = "]"
        lWSC.Write(lsTmp)
        lbOK = True

ExitHandler:
        On Error Resume Next
        ' Runs after both success and failure, so a failed export still leaves a closed file
        ' holding the rows written so far.
        lWSC.Close()
        Return lbOK

ErrorHandler:
        bmBase.ErrorProc("Menu2JSON_MenuType")
        Resume ExitHandler
        Resume Next
        Return lbOK
    End Function


    ''' <summary>
    ''' Same writer as Menu2JSON_MenuType, except that ItemNote and Remark are the fields converted.
    ''' </summary>
    Function Menu2JSON_MenuNote(ByRef pRST As FitsRS, ByVal psFileName As String, ByVal psJPConv As String) As Boolean
        On Error GoTo ErrorHandler

        Dim liJ As Integer
        Dim liI As Integer
        Dim lbOK As Boolean = False
        Dim lWSC As System.IO.StreamWriter
        Dim lsTmp As String
        Dim lsTmp3 As String
        ' Write Data
        lWSC = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        liJ = 0
        lsTmp3 = ""
        lsTmp = "["
        lWSC.Write(lsTmp)
        liJ = 0
        Do While Not pRST.EOF
            If liJ = 0 Then
                lsTmp = "{"
            Else
                lsTmp = ",{"
            End If
            For liI = 0 To pRST.FieldCount - 1
                If liI = 0 Then
                    lsTmp = lsTmp & ""
                Else
                    lsTmp = lsTmp & ","
                End If
                lsTmp3 = Trim(pRST(liI))
                Select Case UCase(pRST.FieldName(liI))
                    Case "ITEMNOTE"
                        If psJPConv = "Y" Then
                            lsTmp3 = JPConv_B2J(lsTmp3)
                        End If
                    Case "REMARK"
                        If psJPConv = "Y" Then
                            lsTmp3 = JPConv_B2J(lsTmp3)
                        End If
                End Select
                lsTmp = lsTmp & QuotJSON(pRST.FieldName(liI)) & ":" & QuotJSON(lsTmp3)
            Next
            liJ = liJ + 1
            lsTmp = lsTmp & "}"
            lWSC.Write(lsTmp)
            pRST.MoveNext()
        Loop
        lsTmp = "]"
        lWSC.Write(lsTmp)
        lbOK = True

ExitHandler:
        On Error Resume Next
        lWSC.Close()
        Return lbOK

ErrorHandler:
        bmBase.ErrorSave("Menu2JSON_MenuNote", "")
        Resume ExitHandler
        Resume Next
        Return lbOK
    End Function

    ''' <summary>
    ''' Same writer as Menu2JSON_MenuType, except that ItemName is the only field converted.
    ''' </summary>
    Function Menu2JSON_MenuItem(ByRef pRST As FitsRS, ByVal psFileName As String, ByVal psJPConv As String) As Boolean
        On Error GoTo ErrorHandler

        Dim liJ As Integer
        Dim liI As Integer
        Dim lbOK As Boolean = False
        Dim lWSC As System.IO.StreamWriter
        Dim lsTmp As String
        Dim lsCODE As String
        Dim lsCODE1 As String
        Dim lsTmp3 As String
        ' Write Data
        lWSC = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        liJ = 0
        lsTmp3 = ""
        lsTmp = "["
        lWSC.Write(lsTmp)
        lsCODE = ""
        lsCODE1 = ""
        liJ = 0
        Do While Not pRST.EOF
            If liJ = 0 Then
                lsTmp = "{"
            Else
                lsTmp = ",{"
            End If
            For liI = 0 To pRST.FieldCount - 1
                If liI = 0 Then
                    lsCODE = ""
                    lsTmp = lsTmp & ""
                Else
                    lsTmp = lsTmp & ","
                End If
                lsTmp3 = Trim(pRST(liI))
                Select Case UCase(pRST.FieldName(liI))
                    Case "ITEMCODE"
                        lsCODE = lsTmp3
                    Case "ITEMNAME"
                        If psJPConv = "Y" Then
                            lsTmp3 = JPConv_B2J(lsTmp3)
                        End If
                End Select
                lsTmp = lsTmp & QuotJSON(pRST.FieldName(liI)) & ":" & QuotJSON(lsTmp3)
            Next
            liJ = liJ + 1
            lsTmp = lsTmp & "}"
            lWSC.Write(lsTmp)
            pRST.MoveNext()
        Loop
        lsTmp = "]"
        lWSC.Write(lsTmp)
        lbOK = True

ExitHandler:
        On Error Resume Next
        lWSC.Close()
        Return lbOK

ErrorHandler:
        bmBase.ErrorSave("Menu2JSON_MenuItem", "")
        Resume ExitHandler
        Resume Next
        Return lbOK
    End Function

    ''' <summary>
    ''' Rebuilds mUnicodeMap from a comma-separated file. Each used line needs at least three
    ''' fields: field 1 becomes the key, and field 2 gives four hex digits for the replacement
    ''' character. A missing file shows a message and leaves the map empty, which turns conversion
    ''' off.
    ''' </summary>
    Sub JPCode_Init(ByVal psFile As String)
        Dim lsTmp As String
        Dim lsTmp2() As String
        Dim bytes() As Byte
        Dim strM As String

        On Error GoTo ErrorHandler
        ' The map is reset before the existence check, so a failed reload never keeps entries from
        ' an earlier load.
        mUnicodeMap = New Dictionary(Of String, String)
        mUnicodeMap.Clear()

        If Not bmBase.FileExists(psFile) Then
            lsTmp = bmBase._T("請安裝日文轉換字碼表", "") & ":" & psFile
            frmMsg.ShowMsg(lsTmp, "", False)
            Exit Sub
        End If

        Dim sr As New System.IO.StreamReader(psFile)
        Dim objUTF8 = New System.Text.UnicodeEncoding()

        Do While Not sr.EndOfStream
            lsTmp = sr.ReadLine
            If lsTmp = "" Then
                Continue Do
            End If
            lsTmp2 = Split(lsTmp, ",")
            ' Lines with fewer than three fields are skipped.
            If UBound(lsTmp2) < 2 Then
                Continue Do
            End If

            ' UnicodeEncoding decodes little-endian, so the first hex pair is the low byte. For
            ' example, "ABCD" gives bytes {&HAB, &HCD} and the character U+CDAB.
            bytes = New Byte() {0, 0}
            bytes(0) = System.Convert.ToByte(ValFS("&H" & LeftFS(lsTmp2(2), 2)))
            bytes(1) = System.Convert.ToByte(ValFS("&H" & RightFS(lsTmp2(2), 2)))
            strM = objUTF8.GetString(bytes)
            ' Add throws on a duplicate key, which jumps to the handler and stops loading. Entries
            ' added before that line stay in the map.
            mUnicodeMap.Add(lsTmp2(1), strM)
        Loop
        sr.Close()

ExitHandler:
        On Error Resume Next
        sr.Close()
        Exit Sub

ErrorHandler:
        bmBase.ErrorSave("JPCode_Init", "")
        Resume ExitHandler
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the input unchanged if the map is empty, the input is empty, or an error occurs,
    ''' because the result is assigned only after the loop.
    ''' </summary>
    Function JPConv_B2J(ByVal psUniStr As String) As String
        Dim lsTmp As String
        Dim lsTmpA As String
        Dim lsResult As String
        On Error GoTo ErrorHandler
        JPConv_B2J = psUniStr

        If mUnicodeMap.Count = 0 Then
            Exit Function
        End If
        If psUniStr.Length = 0 Then
            Exit Function
        End If

        lsResult = ""
        For liI As Integer = 1 To psUniStr.Length
            lsTmpA = Mid(psUniStr, liI, 1)
            ' The lookup key is the first five characters of the HexDump text for one character,
            ' so keys in the code file must use that same form.
            lsTmp = HexDump(lsTmpA, 10)
            lsTmp = Mid(lsTmp, 1, 5)
            ' Characters with no entry are copied through, so a partial map changes only the
            ' characters it lists.
            If mUnicodeMap.ContainsKey(lsTmp) = False Then
                lsResult = lsResult & lsTmpA
            Else
                lsResult = lsResult & mUnicodeMap(lsTmp)
            End If
        Next
        JPConv_B2J = lsResult

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        bmBase.ErrorSave("JPConv_B2J", "")
        Resume ExitHandler
        Resume Next

    End Function

    ''' <summary>
    ''' Uses the same map and the same lookup as JPConv_B2J, so for a given input it returns the
    ''' same result.
    ''' </summary>
    Function JPConv_J2B(ByVal psUniStr As String) As String
        Dim lsTmp As String
        Dim lsTmpA As String
        Dim lsResult As String
        On Error GoTo ErrorHandler
        JPConv_J2B = psUniStr

        If mUnicodeMap.Count = 0 Then
            Exit Function
        End If
        If psUniStr.Length = 0 Then
            Exit Function
        End If

        lsResult = ""
        For liI As Integer = 1 To psUniStr.Length
            lsTmpA = Mid(psUniStr, liI, 1)
            lsTmp = HexDump(lsTmpA, 10)
            lsTmp = Mid(lsTmp, 1, 5)
            If mUnicodeMap.ContainsKey(lsTmp) = False Then
                lsResult = lsResult & lsTmpA
            Else
                lsResult = lsResult & mUnicodeMap(lsTmp)
            End If
        Next
        JPConv_J2B = lsResult

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        bmBase.ErrorSave("JPConv_J2B", "")
        Resume ExitHandler
        Resume Next

    End Function

    ''' <summary>
    ''' Uses the same map and the same lookup as JPConv_B2J.
    ''' </summary>
    Function JPCode_ConvBIG5(ByVal psUniStr As String) As String
        Dim lsTmp As String
        Dim lsTmpA As String
        Dim lsResult As String
        On Error GoTo ErrorHandler
        JPCode_ConvBIG5 = psUniStr

        If mUnicodeMap.Count = 0 Then
            Exit Function
        End If
        If psUniStr.Length = 0 Then
            Exit Function
        End If

        lsResult = ""
        For liI As Integer = 1 To psUniStr.Length
            lsTmpA = Mid(psUniStr, liI, 1)
            lsTmp = HexDump(lsTmpA, 10)
            lsTmp = Mid(lsTmp, 1, 5)
            If mUnicodeMap.ContainsKey(lsTmp) = False Then
                lsResult = lsResult & lsTmpA
            Else
                lsResult = lsResult & mUnicodeMap(lsTmp)
            End If
        Next
        JPCode_ConvBIG5 = lsResult

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        bmBase.ErrorSave("JPCode_ConvBIG5", "")
        Resume ExitHandler
        Resume Next

    End Function


    Function getSQLVER(ByRef poFC As FitsConnection) As String
        On Error GoTo ErrorHandler
        getSQLVER = ""

        Dim lsConn As String
        Dim loRST As FitsRS
        Dim lsTmp As String

        lsConn = poFC.Dscp
        loRST = poFC.Execute("select @@version as ver", 0)
        If Not loRST.EOF Then
            lsTmp = loRST("ver")
        Else
            Exit Function
        End If
        ' The spaces around the year keep a match from being taken from inside a longer number.
        If InStr(lsTmp, " 2000 ", CompareMethod.Text) > 0 Then
            lsTmp = "2000"
        ElseIf InStr(lsTmp, " 2008 ", CompareMethod.Text) > 0 Then
            lsTmp = "2008"
        Else
            lsTmp = Trim(lsTmp)
        End If
        getSQLVER = lsTmp

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        bmBase.ErrorProc("getSQLVER")
        Resume ExitHandler
        Resume Next

    End Function

    ''' <summary>
    ''' Builds the JSON array in memory and returns it. The result starts as "[]" and is replaced
    ''' only after the loop finishes, so an error or an empty recordset both return "[]".
    ''' </summary>
    Function Rst2JsonStr(ByRef pRST As FitsRS) As String
        On Error GoTo ErrorHandler

        Dim lsResult As String = "[]"
        Dim lsTmp As String
        Dim liI As Integer
        Dim liJ As Integer

        lsTmp = "["
        liJ = 0
        Do While Not pRST.EOF
            liJ = liJ + 1
            If liJ <> 1 Then
                lsTmp = lsTmp & ","
            End If
            lsTmp = lsTmp & "{"

            For liI = 0 To pRST.FieldCount - 1
                Dim lvTmp As String
                If liI > 0 Then
                    lsTmp = lsTmp & ","
                End If
                lvTmp = ""
                ' Field names are quoted by QuotDStr, not QuotJSON, so keys do not go through
                ' EscJSON.
                lsTmp = lsTmp & QuotDStr(pRST.FieldName(liI)) & ":"
                ' Concatenating "" turns a Nothing value into an empty string before the type
                ' check.
                lvTmp = pRST(liI) & ""
                ' Numeric columns are written without quotes, and all other columns are quoted
                ' with QuotJSON.

                Select Case pRST.DataType(liI)
                    Case FitsDataType.Numeric
                        If lvTmp = "" Then
                            ' An empty numeric value becomes JSON null, because a bare empty value
                            ' would break the JSON syntax.
                            lsTmp = lsTmp & "null"
                        Else
                            lsTmp = lsTmp & lvTmp
                        End If
                    Case Else
                        lsTmp = lsTmp & QuotJSON(lvTmp)

                End Select
            Next
            lsTmp = lsTmp & "}"
            pRST.MoveNext()
        Loop
        lsTmp = lsTmp & "]"
        lsResult = lsTmp

ExitHandler:
        On Error Resume Next
        Return lsResult

ErrorHandler:
        bmBase.ErrorProc("Rst2JsonStr")
        Resume ExitHandler
        Resume Next
        Return lsResult
    End Function

    ''' <summary>
    ''' Writes the whole recordset to a file as string-valued JSON objects. It deletes any existing
    ''' file first, and returns True only after the closing bracket is written.
    ''' </summary>
    Function Rst2JSON(ByRef pRST As FitsRS, ByVal psFileName As String) As Boolean
        On Error GoTo ErrorHandler
        Dim liJ As Integer
        Dim liI As Integer
        Dim lbOK As Boolean = False
        Dim lWSC As System.IO.StreamWriter
        Dim lsTmp As String

        If bmBase.FileExists(psFileName) Then
            System.IO.File.Delete(psFileName)
            bmBase.DoEvents()
        End If

        ' Write Data
        lWSC = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        liJ = 0
        lsTmp = "["
        lWSC.Write(lsTmp)
        Do While Not pRST.EOF
            liJ = liJ + 1
            If liJ = 1 Then
                lsTmp = "{"
            Else
                lsTmp = ",{"
            End If
            lWSC.Write(lsTmp)
            For liI = 0 To pRST.FieldCount - 1
                If liI = 0 Then
                    ' Values are not trimmed here, but QuotJSON trims them anyway.
                    lsTmp = QuotJSON(pRST.FieldName(liI)) & ":" & QuotJSON(pRST(liI))
                Else
                    lsTmp = lsTmp & "," & QuotJSON(pRST.FieldName(liI)) & ":" & QuotJSON(pRST(liI))
                End If
            Next
            lWSC.Write(lsTmp)
            lsTmp = "}"
            lWSC.Write(lsTmp)
            pRST.MoveNext()
        Loop
        lsTmp = "]"
        lWSC.Write(lsTmp)
        lbOK = True

ExitHandler:
        On Error Resume Next
        lWSC.Close()
        Return lbOK

ErrorHandler:
        bmBase.ErrorProc("Rst2JSON")
        Resume ExitHandler
        Resume Next
        Return lbOK

    End Function

    ''' <summary>
    ''' Wraps a value as a JSON string. Nothing and "" both give "". Leading and trailing spaces are
    ''' trimmed, and backslashes and control characters are escaped. Double quotes are turned into
    ''' apostrophes rather than escaped, so say "hi" comes out as "say 'hi'".
    ''' </summary>
    Public Function QuotJSON(ByVal pvStr As String) As String
        Dim lsTmp As String
        If pvStr = "" Then
            Return """" & """"
        End If
        lsTmp = EscJSON(Trim(pvStr))
        If InStr(1, lsTmp, """", CompareMethod.Text) > 0 Then
            Return """" & Replace(lsTmp, """", "'", 1, , CompareMethod.Text) & """"
        Else
            Return """" & lsTmp & """"
        End If

    End Function

    Private Function EscJSON(ByVal psStr As String) As String
        Dim loSB As New System.Text.StringBuilder()
        For Each lcCh As Char In psStr
            If lcCh = "\"c Then
                loSB.Append("\\")
            ElseIf AscW(lcCh) < 32 Then
                loSB.Append("\u" & AscW(lcCh).ToString("x4"))
            Else
                loSB.Append(lcCh)
            End If
        Next
        Return loSB.ToString()
    End Function
End Module
