' Builds raw command byte arrays for a receipt printer. Every function returns a new Byte() with
' fixed control bytes and letter codes at set offsets and the caller's values placed between them;
' nothing here sends data or keeps state between calls. Callers join the pieces, as Set_Top_Logo,
' Stamp, Print_NV_Data and Locate do through Add_Array, and write the joined array to the device
' themselves. Positions and sizes travel as a low byte (value Mod 256) followed by a high byte
' (Int(value / 256)). Integer arguments are narrowed to Byte when stored, so values outside 0–255
' overflow under default checking: builders with On Error GoTo pass that to ErrorSave and return
' Nothing, BCMD_T70PageMode skips the failing byte, and the rest raise to the caller.
Option Compare Text

Module EPSON_TM

    ''' <summary>
    ''' These control-byte values open every sequence below; Open_Parenthesis and Dollar_Sign are
    ''' the ASCII codes of "(" and "$", used as the second byte of the multi-part commands.
    ''' </summary>
    Const ESC = 27
    Const FS = 28
    Const GS = 29
    Const Open_Parenthesis = 40 '(
    Const Dollar_Sign = 36 '$

    ''' <summary>
    ''' A through Z hold the ASCII codes of the capital letters and fill command-letter bytes by
    ''' name. Methods that declare a local i, L or H, such as the barcode builders and
    ''' ESC_PageSet_CMD, hide the constant of that name inside the method.
    ''' </summary>
    Const A = &H41
    Const B = &H42
    Const c = &H43
    Const D = &H44
    Const E = &H45
    Const F = &H46
    Const G = &H47
    Const H = &H48
    Const i = &H49
    Const J = &H4A
    Const K = &H4B
    Const L = &H4C
    Const M = &H4D
    Const N = &H4E
    Const O = &H4F
    Const P = &H50
    Const Q = &H51
    Const R = &H52
    Const S = &H53
    Const T = &H54
    Const U = &H55
    Const V = &H56
    Const W = &H57
    Const X = &H58
    Const Y = &H59
    Const Z = &H5A

    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)

    '====================================
    '     Basic Setting Command
    '     基礎設定命令集
    '====================================
    '初始化印表機
    Public Function BCMD_Reset() As Byte()
        ' ESC_Init_CMD returns the same two bytes, and ESC_PageSet_CMD and BCMD_T70PageMode both
        ' begin with them.
        Dim BArray(1) As Byte

        BArray(0) = ESC
        BArray(1) = &H40

        BCMD_Reset = BArray
    End Function
    '打開錢箱
    Public Function BCMD_OpenDrawer() As Byte()
        Dim BArray(5) As Byte

        BArray(0) = ESC
        BArray(1) = &H70 'p
        BArray(2) = 0 'pin2 (0,1)
        BArray(3) = &H19
        BArray(4) = &HFA

        BCMD_OpenDrawer = BArray
    End Function
    '設定對齊模式
    'Alighment 0 = left
    'Alighment 1 = Center
    'Alighment 2 = Right
    '
    Public Function BCMD_SetAlign(Alighment As Integer) As Byte()
        ' Alighment is written unchecked as the third byte, so a value such as 3 goes to the
        ' printer as is, and anything outside 0–255 overflows on the Byte assignment.
        Dim BArray(2) As Byte

        BArray(0) = ESC
        BArray(1) = &H61
        BArray(2) = Alighment

        BCMD_SetAlign = BArray
    End Function
    'DoubleHW:倍率 0~15 ()
    '設定中文大小
    Public Function BCMD_SetCNDHDW(Optional DoubleHW As Integer = &HC) As Byte()
        ' The default &HC is the value BCMD_SetDHDW sends after FS !, so calling this with no
        ' argument reproduces the second half of that builder.
        Dim BArray(2) As Byte

        BArray(0) = FS
        BArray(1) = &H21
        BArray(2) = DoubleHW

        BCMD_SetCNDHDW = BArray
    End Function
    'DoubleHW:倍率 0~15 ()
    '設定英數大小 高寬
    Public Function BCMD_SetENDHDW(Optional DoubleHW As Integer = &H30) As Byte()
        ' The default &H30 matches the first triple of BCMD_SetDHDW, so this call followed by
        ' BCMD_SetCNDHDW, both with defaults, yields the same six bytes in the same order.
        Dim BArray(2) As Byte

        BArray(0) = ESC
        BArray(1) = &H21
        BArray(2) = DoubleHW

        BCMD_SetENDHDW = BArray
    End Function
    '設定英數、中文大小
    Public Function BCMD_SetDHDW() As Byte()
        ' The ESC ! part is written first and the FS ! part second, each with the default value of
        ' its single-purpose builder.
        Dim BArray(5) As Byte

        BArray(0) = ESC
        BArray(1) = &H21
        BArray(2) = &H30
        BArray(3) = FS
        BArray(4) = &H21
        BArray(5) = &HC

        BCMD_SetDHDW = BArray
    End Function
    ''' <summary>
    ''' Same layout as BCMD_SetDHDW but with caller values: SH follows ESC ! and SW follows FS !.
    ''' Both default to 0, so a call with no arguments sends zero for both size bytes.
    ''' </summary>
    Public Function BCMD_SetSHSW(Optional SH As Integer = 0, Optional SW As Integer = 0) As Byte()
        Dim BArray(5) As Byte

        BArray(0) = ESC
        BArray(1) = &H21
        BArray(2) = SH
        BArray(3) = FS
        BArray(4) = &H21
        BArray(5) = SW

        BCMD_SetSHSW = BArray
    End Function
    ''' <summary>
    ''' The byte after the command letter is fixed at 0 and CNCharSpace follows it;
    ''' BCMD_SetCharSpace emits this same four-byte form before its ESC part.
    ''' </summary>
    Public Function BCMD_SetCNCharSpace(CNCharSpace As Integer) As Byte()
        Dim BArray(3) As Byte

        BArray(0) = FS
        BArray(1) = &H53
        BArray(2) = 0
        BArray(3) = CNCharSpace

        BCMD_SetCNCharSpace = BArray
    End Function
    '設定英數字距
    Public Function BCMD_SetENCharSpace(ENCharSpace As Integer) As Byte()
        Dim BArray(2) As Byte

        BArray(0) = ESC
        BArray(1) = &H20
        BArray(2) = ENCharSpace

        BCMD_SetENCharSpace = BArray
    End Function
    ''' <summary>
    ''' Sets both spacings to one value. The first four bytes equal BCMD_SetCNCharSpace(CharSpace)
    ''' and the last three equal BCMD_SetENCharSpace(CharSpace); with the default 1 the array is 28,
    ''' 83, 0, 1, 27, 32, 1.
    ''' </summary>
    Public Function BCMD_SetCharSpace(Optional CharSpace As Integer = 1) As Byte()
        Dim BArray(6) As Byte

        BArray(0) = FS
        BArray(1) = &H53
        BArray(2) = 0
        BArray(3) = CharSpace
        BArray(4) = ESC
        BArray(5) = &H20
        BArray(6) = CharSpace

        BCMD_SetCharSpace = BArray
    End Function
    '設定行距
    'LineSpace 0~255 (1/360吋)
    Public Function BCMD_SetLineSpace(Optional LineSpace As Integer = 70) As Byte()
        ' With the unit in the comment above, the default 70 gives 70/360 of an inch, about 0.19
        ' inch.
        Dim BArray(2) As Byte

        BArray(0) = ESC
        BArray(1) = &H33
        BArray(2) = LineSpace

        BCMD_SetLineSpace = BArray
    End Function

    ''' <summary>
    ''' Same bytes as GS_V_CMD(&amp;H41, 0): mode &amp;H41 is not one of 0, 1, 48 or 49, so that
    ''' builder takes its four-byte branch and appends the trailing 0 too.
    ''' </summary>
    Public Function BCMD_CutALL() As Byte()
        Dim BArray(3) As Byte

        BArray(0) = GS
        BArray(1) = &H56
        BArray(2) = &H41
        BArray(3) = 0

        BCMD_CutALL = BArray
    End Function
    '=====================================
    '   Bit Map Command
    '   點陣圖命令集
    '=====================================
    '列印點陣圖
    Public Function BCMD_PrintBMP(KeyCode1 As Integer, KeyCode2 As Integer) As Byte()
        ' Same bytes as GS_Open_Parenthesis_L_Fn69_CMD(KeyCode1, KeyCode2, 1, 1); the count 6 in
        ' bytes 3 and 4 covers bytes 5 through 10. A key code outside 0–255 fails the Byte
        ' assignment, ErrorSave gets the function name, and the function returns Nothing because
        ' its result was never assigned.
        On Error GoTo GetError
        Const FunctionName As String = "BCMD_PrintBMP"
        Dim Infor1 As String = "列印點陣圖"
        Dim Infor2 As String = ""
        Dim BArray() As Byte

        ReDim BArray(10)

        BArray(0) = GS
        BArray(1) = &H28
        BArray(2) = &H4C
        BArray(3) = 6
        BArray(4) = 0
        BArray(5) = 48
        BArray(6) = &H45 'E
        BArray(7) = KeyCode1 '輸入 key code
        BArray(8) = KeyCode2 '輸入 key code
        BArray(9) = 1
        BArray(10) = 1

        BCMD_PrintBMP = BArray
GetExit:
        On Error GoTo 0
        Exit Function
GetError:
        ErrorSave(FunctionName, "")
        Resume GetExit
    End Function
    '=====================================
    '   Bar Code Command
    '   條碼命令集
    '=====================================
    '39
    Public Function BCMD_Barcode_39(sCode As String, Optional Width As Integer = 2, Optional Height As Integer = 80, Optional CodePostion As Integer = 2) As Byte()
        On Error GoTo GetError
        Const FunctionName As String = "BCMD_Barcode_39"
        Dim Infor1 As String = "列印條碼"
        Dim Infor2 As String = ""
        Dim BArray() As Byte
        Dim CodeBArray() As Byte
        Dim i As Integer, DataLen As Integer
        ' Round-tripping through the Default code page into ASCII turns any character ASCII cannot
        ' hold into the encoder's "?" replacement, so DataLen is one byte per character; "AB12"
        ' gives 4.
        CodeBArray = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.ASCII, System.Text.Encoding.Default.GetBytes(sCode))
        DataLen = CodeBArray.Length
        ' Sixteen header bytes (indices 0–15) come before the data at 16 onward. The single length
        ' byte at index 15 limits the data to 255 bytes; a longer code fails that assignment and
        ' the error path returns Nothing.
        ReDim BArray(DataLen + 15)
        BArray(0) = GS
        BArray(1) = &H48
        BArray(2) = CodePostion 'Print Code Under the Barcode
        BArray(3) = GS
        BArray(4) = &H66
        ' GS f is followed by 1 here and by 0 in BCMD_Barcode_128. ESC_Barcode_CMD takes this byte
        ' as FontType, so this builder equals ESC_Barcode_CMD(CodePostion, 1, Height, Width, &H45,
        ' sCode).
        BArray(5) = &H1
        BArray(6) = GS
        BArray(7) = &H68
        BArray(8) = Height
        BArray(9) = GS
        BArray(10) = &H77
        BArray(11) = Width
        BArray(12) = GS
        BArray(13) = &H6B '   PARAM
        BArray(14) = &H45 '      =E
        BArray(15) = DataLen
        For i = 0 To DataLen - 1
            BArray(16 + i) = CodeBArray(i)
        Next
        BCMD_Barcode_39 = BArray
GetExit:
        On Error GoTo 0
        Exit Function
GetError:
        ErrorSave(FunctionName, "")
        Resume GetExit
    End Function

    '128
    Public Function BCMD_Barcode_128(sCode As String, Optional Width As Integer = 2, Optional Height As Integer = 80, Optional CodePostion As Integer = 2) As Byte()
        On Error GoTo GetError
        Const FunctionName As String = "BCMD_Barcode_128"
        Dim Infor1 As String = "列印條碼"
        Dim Infor2 As String = ""
        Dim BArray() As Byte
        Dim CodeBArray() As Byte
        Dim i As Integer, DataLen As Integer
        ' Same ASCII conversion as BCMD_Barcode_39, so non-ASCII characters arrive as "?" and
        ' DataLen counts characters.
        CodeBArray = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.ASCII, System.Text.Encoding.Default.GetBytes(sCode))
        DataLen = CodeBArray.Length
        ' Two more header bytes than BCMD_Barcode_39: indices 16 and 17 hold a fixed prefix and
        ' the data starts at 18, giving DataLen + 18 bytes in all.
        ReDim BArray(DataLen + 17)
        BArray(0) = GS
        BArray(1) = &H48
        BArray(2) = CodePostion  'Print Code Under the Barcode
        BArray(3) = GS
        BArray(4) = &H66
        BArray(5) = &H0
        BArray(6) = GS
        BArray(7) = &H68
        BArray(8) = Height
        BArray(9) = GS
        BArray(10) = &H77
        BArray(11) = Width
        BArray(12) = GS
        BArray(13) = &H6B '   PARAM
        BArray(14) = &H49 '      =I
        ' The length byte counts the two prefix bytes as well. "12345" gives DataLen 5 and a
        ' length byte of 7, so DataLen may be at most 253 before the assignment overflows.
        BArray(15) = DataLen + 2
        BArray(16) = &H7B
        BArray(17) = &H41

        For i = 0 To DataLen - 1
            BArray(18 + i) = CodeBArray(i)
        Next
        BCMD_Barcode_128 = BArray
GetExit:
        On Error GoTo 0
        Exit Function
GetError:
        ErrorSave(FunctionName, "")
        Resume GetExit
    End Function
    '=====================================
    '   Page Mode Command
    '   頁模式命令集
    '=====================================
    '移動列印座標
    Public Function BCMD_SetPosition(X As Decimal, Y As Decimal) As Byte()
        On Error GoTo GetError
        Const FunctionName As String = "BCMD_SetPosition"
        Dim Infor1 As String = "移動列印座標"
        Dim Infor2 As String = ""
        Dim BArray() As Byte
        Dim nL As Integer
        Dim nH As Integer
        Dim nLb As Integer
        Dim nHb As Integer
        ReDim BArray(7)

        ' Coordinates are scaled by 8 and split into a low and a high byte. Because * binds
        ' tighter than Mod, this is (X * 8) Mod 256. X = 40 gives 320, so nL = 64 and nH = 1. A
        ' fractional product such as 82.4 leaves a fractional remainder that is rounded when
        ' stored in the Integer.
        nL = X * 8 Mod 256
        nH = Int(X * 8 / 256)
        nLb = Y * 8 Mod 256
        nHb = Int(Y * 8 / 256)

        ' The horizontal ESC $ pair comes first and the vertical GS $ pair second; Locate emits
        ' the same two commands in the opposite order.
        BArray(0) = ESC
        BArray(1) = &H24
        BArray(2) = nL
        BArray(3) = nH
        BArray(4) = GS
        BArray(5) = &H24
        BArray(6) = nLb
        BArray(7) = nHb

        BCMD_SetPosition = BArray
GetExit:
        On Error GoTo 0
        Exit Function
GetError:
        ErrorSave(FunctionName, "")
        Resume GetExit
    End Function
    ''' <summary>
    ''' Produces the same 21 bytes as ESC_PageSet_CMD for the same arguments, except that Width is
    ''' Decimal here. Under On Error Resume Next a failing Byte assignment, such as a high byte
    ''' above 255, is skipped, and that byte keeps its zero value instead of the call failing. Width
    ''' = 72 gives 576, so nWH = 64 and nLW = 2.
    ''' </summary>
    Public Function BCMD_T70PageMode(Width As Decimal, Length As Decimal, Direction As Integer) As Byte()
        On Error Resume Next
        Dim BArray(20) As Byte
        Dim nWH As Integer 'nWidth
        Dim nLW As Integer 'nWidth
        Dim nHL As Integer 'nLength
        Dim nLL As Integer 'nLength
        nWH = Width * 8 Mod 256
        nLW = Int(Width * 8 / 256)
        nHL = Length * 8 Mod 256
        nLL = Int(Length * 8 / 256)

        ' Begins with the bytes BCMD_Reset returns, so style or spacing commands meant for this
        ' page have to be sent after this sequence, not before it.
        BArray(0) = ESC
        BArray(1) = &H40

        BArray(2) = ESC
        BArray(3) = &H4C

        BArray(4) = GS
        BArray(5) = &H50
        BArray(6) = 0
        BArray(7) = 0

        ' Bytes 10–13 are always 0; only bytes 14–17 carry the computed width and length pairs.
        BArray(8) = ESC
        BArray(9) = &H57
        BArray(10) = 0
        BArray(11) = 0
        BArray(12) = 0
        BArray(13) = 0
        BArray(14) = nWH 'xL
        BArray(15) = nLW 'xH
        BArray(16) = nHL 'yL
        BArray(17) = nLL 'yH

        BArray(18) = ESC
        BArray(19) = &H54
        BArray(20) = Direction

        BCMD_T70PageMode = BArray
    End Function
    '結束頁模式 列印 結束
    Public Function BCMD_EndPageMode() As Byte()
        Dim BArray(0) As Byte

        ' This is a single byte, not a multi-byte command. The function comment marks it as ending
        ' page mode and printing, which closes the page-mode sequences built above.
        BArray(0) = &HC
        BCMD_EndPageMode = BArray
    End Function
    '=====================================
    '   Cut Paper Command
    '   切紙命令集
    '=====================================
    '切紙
    Public Function BCMD_CutPaper(Optional iLine As Integer = 5) As Byte()
        ' Two commands in one array: the iLine value (default 5) follows ESC d, then ESC i follows
        ' with no parameter.
        Dim BArray(4) As Byte

        BArray(0) = ESC
        BArray(1) = &H64
        BArray(2) = iLine
        BArray(3) = ESC
        BArray(4) = &H69
        BCMD_CutPaper = BArray
    End Function
    ''' <summary>
    ''' Same bytes as GS_V_CMD(&amp;H42, 0) and ESC_CutPaper_CMD(&amp;H42, 0), both of which take
    ''' their four-byte branch for this mode.
    ''' </summary>
    Public Function BCMD_CutV() As Byte()
        Dim BArray(3) As Byte

        BArray(0) = GS
        BArray(1) = &H56
        BArray(2) = &H42
        BArray(3) = 0
        BCMD_CutV = BArray
    End Function

    '=====================================
    '   QR Code Command
    '   Bar Code
    '=====================================
    Public Function BCMD_QRCode(PrintData As String, Optional QRSize As Integer = 6) As Byte()
        On Error GoTo GetError
        Dim FncName As String = "BCMD_QRCode"
        Dim BArray() As Byte
        Dim sBArray() As Byte
        Dim QRModel As Integer
        Dim i As Integer          'Temp

        ' PrintData is first encoded in the Default code page and then converted to UTF-8, so any
        ' character that code page cannot represent is replaced before the UTF-8 step;
        ' ESC_QRCode_UTF8 encodes directly instead.
        sBArray = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(PrintData))
        Dim DataLen As Integer = sBArray.Length
        Dim nL As Integer
        Dim nH As Integer
        Dim QRErrorLevel As Integer

        ' The model and error level are fixed here. ESC_QRCode_UTF8 and ESC_QRCode_CMD take them
        ' as arguments and otherwise build the same layout.
        QRModel = 50
        QRErrorLevel = 49

        ' The store block's two-byte count covers the three bytes 49, &H50, &H30 at indices 30–32
        ' plus the data. A 300-byte payload gives 303, so nL = 47 and nH = 1.
        nL = (DataLen + 3) Mod 256
        nH = Int((DataLen + 3) / 256)

        ' Indices 0–32 precede the data, the data fills 33 to 32 + DataLen, and the final
        ' eight-byte block ends at 40 + DataLen, the array's upper bound.
        ReDim BArray(DataLen + 40)

        BArray(0) = GS
        BArray(1) = &H28
        BArray(2) = &H6B
        BArray(3) = 4
        BArray(4) = 0
        BArray(5) = 49
        BArray(6) = &H41
        BArray(7) = QRModel '預設
        BArray(8) = 0

        BArray(9) = GS
        BArray(10) = &H28
        BArray(11) = &H6B
        BArray(12) = 3
        BArray(13) = 0
        BArray(14) = 49
        BArray(15) = &H43
        BArray(16) = QRSize

        BArray(17) = GS
        BArray(18) = &H28
        BArray(19) = &H6B
        BArray(20) = 3
        BArray(21) = 0
        BArray(22) = 49
        BArray(23) = &H45
        BArray(24) = QRErrorLevel    'L=48,M=49,Q=50, H=51

        nL = (DataLen + 3) Mod 256
        nH = Int((DataLen + 3) / 256)

        BArray(25) = GS
        BArray(26) = &H28
        BArray(27) = &H6B
        BArray(28) = nL
        BArray(29) = nH
        BArray(30) = 49
        BArray(31) = &H50
        BArray(32) = &H30

        ' i starts at 1 so that data byte i - 1 lands at 32 + i. An empty string skips the loop,
        ' and the final block then starts directly at index 33.
        For i = 1 To DataLen
            BArray(32 + i) = sBArray(i - 1)
        Next

        BArray(33 + DataLen) = GS
        BArray(34 + DataLen) = &H28
        BArray(35 + DataLen) = &H6B
        BArray(36 + DataLen) = 3
        BArray(37 + DataLen) = 0
        BArray(38 + DataLen) = 49
        BArray(39 + DataLen) = &H51
        BArray(40 + DataLen) = &H30

        BCMD_QRCode = BArray
GetExit:
        On Error GoTo 0
        Exit Function
GetError:
        ErrorSave(FncName, "")
        Resume GetExit
    End Function
    ''' <summary>
    ''' Chains three FS ( E builders in order: Fn62 with the key codes, position and removed-line
    ''' byte, then Fn64 with every flag 49, then Fn65(48, 48). The result is 11 + 17 + 9 = 37 bytes.
    ''' </summary>
    Public Function Set_Top_Logo(KeyCode1 As Integer, KeyCode2 As Integer, Position As Byte, RemovedLine As Byte) As Byte()
        Dim BArray() As Byte

        BArray = FS_Open_Parenthesis_E_Fn62_CMD(KeyCode1, KeyCode2, Position, RemovedLine)

        Dim BArray1() As Byte

        BArray1 = FS_Open_Parenthesis_E_Fn64_CMD(49, 49, 49, 49, 49)
        BArray = Add_Array(BArray, BArray1)

        BArray1 = FS_Open_Parenthesis_E_Fn65_CMD(48, 48)
        BArray = Add_Array(BArray, BArray1)

        Set_Top_Logo = BArray
    End Function

    ''' <summary>
    ''' Returns Fn60 with mode 48 followed by the same Fn65(48, 48) tail that Set_Top_Logo ends
    ''' with, 11 + 9 = 20 bytes.
    ''' </summary>
    Public Function Disable_Set_Top_Logo() As Byte()
        Dim BArray() As Byte

        BArray = FS_Open_Parenthesis_E_Fn60_CMD(48)
        Dim BArray1() As Byte
        BArray1 = FS_Open_Parenthesis_E_Fn65_CMD(48, 48)
        BArray = Add_Array(BArray, BArray1)

        Disable_Set_Top_Logo = BArray
    End Function
    ''' <summary>
    ''' The count in bytes 3 and 4 (6, 0) covers bytes 5 through 10. The last three bytes are the
    ''' fixed letters C, L and R taken from the module constants.
    ''' </summary>
    Public Function FS_Open_Parenthesis_E_Fn60_CMD(Cancel_Mode As Byte) As Byte()

        Dim BArray(10) As Byte
        BArray(0) = FS
        BArray(1) = Open_Parenthesis
        BArray(2) = E
        BArray(3) = 6
        BArray(4) = 0
        BArray(5) = &H3C '映像CPT代碼60 hex
        BArray(6) = 2
        BArray(7) = Cancel_Mode

        BArray(8) = c
        BArray(9) = L
        BArray(10) = R


        FS_Open_Parenthesis_E_Fn60_CMD = BArray
    End Function

    ''' <summary>
    ''' The count 6 covers bytes 5–10: the function byte, the fixed 2, both key codes, Position and
    ''' RemovedLine. The key codes are Integer and overflow outside 0–255, while Position and
    ''' RemovedLine are already Byte.
    ''' </summary>
    Public Function FS_Open_Parenthesis_E_Fn62_CMD(KeyCode1 As Integer, KeyCode2 As Integer, Position As Byte, RemovedLine As Byte) As Byte()

        Dim BArray(10) As Byte
        BArray(0) = FS
        BArray(1) = Open_Parenthesis
        BArray(2) = E
        BArray(3) = 6
        BArray(4) = 0
        BArray(5) = &H3E '映像CPT代碼62 hex
        BArray(6) = 2
        BArray(7) = KeyCode1
        BArray(8) = KeyCode2
        BArray(9) = Position
        BArray(10) = RemovedLine
        FS_Open_Parenthesis_E_Fn62_CMD = BArray
    End Function

    ''' <summary>
    ''' Five selector/flag pairs follow the fixed 2: &amp;H30, &amp;H40, A, B and C each precede one
    ''' flag. The count 12 therefore equals bytes 5 through 16, and adding a pair means raising that
    ''' count by 2.
    ''' </summary>
    Public Function FS_Open_Parenthesis_E_Fn64_CMD(Fn1_Enable As Byte, Fn2_Enable As Byte, Fn3_Enable As Byte, Fn4_Enable As Byte, Fn5_Enable As Byte) As Byte()

        Dim BArray(16) As Byte
        BArray(0) = FS
        BArray(1) = Open_Parenthesis
        BArray(2) = E
        BArray(3) = 12
        BArray(4) = 0
        BArray(5) = &H40 '映像CPT代碼64 hex
        BArray(6) = 2
        BArray(7) = &H30
        BArray(8) = Fn1_Enable
        BArray(9) = &H40
        BArray(10) = Fn2_Enable
        BArray(11) = A
        BArray(12) = Fn3_Enable
        BArray(13) = B
        BArray(14) = Fn4_Enable
        BArray(15) = c
        BArray(16) = Fn5_Enable
        FS_Open_Parenthesis_E_Fn64_CMD = BArray
    End Function

    ''' <summary>
    ''' The count 4 covers bytes 5–8. The function byte reuses constant A (&amp;H41), whose decimal
    ''' value 65 is the code the comment names.
    ''' </summary>
    Public Function FS_Open_Parenthesis_E_Fn65_CMD(Top_Bottom As Byte, Enable_Flag As Byte) As Byte()

        Dim BArray(8) As Byte
        BArray(0) = FS
        BArray(1) = Open_Parenthesis
        BArray(2) = E
        BArray(3) = 4
        BArray(4) = 0
        BArray(5) = A '映像CPT代碼65 hex

        BArray(6) = 2
        BArray(7) = Top_Bottom
        BArray(8) = Enable_Flag
        FS_Open_Parenthesis_E_Fn65_CMD = BArray
    End Function

    ''' <summary>
    ''' Same three-byte form as BCMD_SetAlign, but with GS instead of ESC; ESC_ASB_CMD builds this
    ''' command too, with a value of 15 or 0.
    ''' </summary>
    Public Function GS_aa_CMD(Mode As Integer) As Byte()

        Dim BArray(2) As Byte
        BArray(0) = GS
        BArray(1) = &H61
        BArray(2) = Mode
        GS_aa_CMD = BArray
    End Function

    ''' <summary>
    ''' Modes 0, 1, 48 and 49 produce the short three-byte form and ignore Motion_Unit; any other
    ''' mode appends Motion_Unit as a fourth byte. ESC_CutPaper_CMD repeats this logic exactly.
    ''' </summary>
    Public Function GS_V_CMD(Mode As Integer, Motion_Unit As Integer) As Byte()

        If Mode = 48 Or Mode = 49 Or Mode = 0 Or Mode = 1 Then
            Dim BArray(2) As Byte
            BArray(0) = GS
            BArray(1) = V
            BArray(2) = Mode
            GS_V_CMD = BArray
        Else
            Dim BArray(3) As Byte
            BArray(0) = GS
            BArray(1) = V
            BArray(2) = Mode
            BArray(3) = Motion_Unit
            GS_V_CMD = BArray
        End If

    End Function

    ''' <summary>
    ''' Panel_Button follows the fixed ESC c 5 bytes unchecked and overflows outside 0–255.
    ''' </summary>
    Public Function ESC_cc_Five_CMD(Panel_Button As Integer) As Byte()

        Dim BArray(3) As Byte
        BArray(0) = ESC
        BArray(1) = &H63 'c
        BArray(2) = &H35 '5 
        BArray(3) = Panel_Button
        ESC_cc_Five_CMD = BArray

    End Function

#Region "處方籤 Function"

    ''' <summary>
    ''' Places the stored data at Row 0, Col 0 through Print_NV_Data, then appends GS_V_CMD(49, 0).
    ''' That call takes the three-byte branch and adds 29, 86, 49.
    ''' </summary>
    Public Function Stamp(KeyCode1 As Integer, KeyCode2 As Integer, Width As Integer, Height As Integer, LineSpace As Integer, CharSpace As Integer, OffSet As Integer) As Byte()

        Dim FirArray() As Byte
        Dim SecArray() As Byte
        FirArray = Print_NV_Data(0, 0, KeyCode1, KeyCode2, Width, Height, LineSpace, CharSpace, OffSet)
        SecArray = GS_V_CMD(49, 0)
        FirArray = Add_Array(FirArray, SecArray)

        Stamp = FirArray

    End Function
    ''' <summary>
    ''' The result is Locate's eight positioning bytes followed by the 11-byte Fn69 block, 19 bytes
    ''' in all. The declaration has no As clause, so the value is returned as Object and converted
    ''' back to Byte() where Stamp assigns it.
    ''' </summary>
    Public Function Print_NV_Data(Row As Decimal, Col As Integer, KeyCode1 As Integer, KeyCode2 As Integer, Width As Integer, Height As Integer, LineSpace As Integer, CharSpace As Integer, OffSet As Integer)

        Dim FirArray() As Byte
        Dim SecArray() As Byte

        FirArray = Locate(Row, Col, LineSpace, CharSpace, OffSet)
        SecArray = GS_Open_Parenthesis_L_Fn69_CMD(KeyCode1, KeyCode2, Width, Height)
        FirArray = Add_Array(FirArray, SecArray)

        Print_NV_Data = FirArray

    End Function

    ''' <summary>
    ''' Copies Source1 and then Source2 into a new array of their combined length, and changes
    ''' neither input despite ByRef. Both must be non-Nothing because Length is read. Two empty
    ''' arrays give ReDim TransDt(-1), which yields an empty result.
    ''' </summary>
    Public Function Add_Array(ByRef Source1() As Byte, ByRef Source2() As Byte) As Byte()
        Dim i As Long

        Dim DtLen As Long = Source1.Length
        Dim SecDtLen As Long = Source2.Length
        Dim TransDt(0) As Byte

        ReDim TransDt(DtLen + SecDtLen - 1)

        For i = 0 To DtLen - 1
            TransDt(i) = Source1(i)
        Next i

        For i = 0 To SecDtLen - 1
            TransDt(i + DtLen) = Source2(i)
        Next i

        Add_Array = TransDt

    End Function
    ''' <summary>
    ''' Turns a character grid into dot positions. Each column is 12 + CharSpace units wide and each
    ''' row is 24 + LineSpace units high, and rows count from 1, so Row 0 already moves down one
    ''' line.
    ''' </summary>
    Private Function Locate(Row As Decimal, Col As Integer, LineSpace As Integer, CharSpace As Integer, OffSet As Integer) As Byte()
        Dim FirArray() As Byte
        Dim SecArray() As Byte

        Dim sNL As Integer
        Dim sNH As Integer

        Dim GSNL As Integer
        Dim GSNH As Integer

        ' LineSpace is clamped to 0–24 before use, so one row step is between 24 and 48 units.
        If LineSpace > 24 Then LineSpace = 24
        If LineSpace < 0 Then LineSpace = 0

        ' Col = 3 with CharSpace = 2 gives 3 × 14 = 42, so sNL = 42 and sNH = 0.
        sNL = (Col * (12 + CharSpace)) Mod 256
        sNH = Int((Col * (12 + CharSpace)) / 256)
        ' Row = 2, LineSpace = 6 and OffSet = 10 give 3 × 30 + 10 = 100, so GSNL = 100 and GSNH =
        ' 0. When the sum is zero or negative, Row is replaced by 4 and the same formula is
        ' applied: Row = -1 with LineSpace and OffSet 0 gives 0 and becomes 5 × 24 = 120.
        If (((Row + 1) * (24 + LineSpace)) + OffSet) > 0 Then
            GSNL = ((Row + 1) * (24 + LineSpace) + OffSet) Mod 256
            GSNH = Int(((Row + 1) * (24 + LineSpace) + OffSet) / 256)
        Else
            Row = 4
            GSNL = ((Row + 1) * (24 + LineSpace) + OffSet) Mod 256
            GSNH = Int(((Row + 1) * (24 + LineSpace) + OffSet) / 256)
        End If

        SecArray = GS_Dollar_Sign_CMD(GSNL, GSNH)
        FirArray = ESC_Dollar_Sign_CMD(sNL, sNH)

        ' SecArray goes first, so the vertical GS $ command precedes the horizontal ESC $ command,
        ' the reverse of BCMD_SetPosition.
        Locate = Add_Array(SecArray, FirArray)
    End Function


    Public Function Del_Logo(KeyCode1 As Integer, KeyCode2 As Integer) As Byte()

        ' Key codes are clamped into &H20–&H7E before the delete command is built: 10 becomes 32
        ' and 200 becomes 126, so any Integer produces valid bytes.
        If KeyCode1 < &H20 Then KeyCode1 = &H20
        If KeyCode2 < &H20 Then KeyCode2 = &H20
        If KeyCode1 > &H7E Then KeyCode1 = &H7E
        If KeyCode2 > &H7E Then KeyCode2 = &H7E

        Del_Logo = GS_Open_Parenthesis_L_Fn66_CMD(KeyCode1, KeyCode2)

    End Function
    ''' <summary>
    ''' Uses the module constant i (&amp;H49) as the command letter; ID is already a Byte, so it
    ''' cannot overflow.
    ''' </summary>
    Public Function GS_I_CMD(ID As Byte) As Byte()

        Dim BArray(2) As Byte
        BArray(0) = GS
        BArray(1) = i
        BArray(2) = ID
        GS_I_CMD = BArray

    End Function

    ''' <summary>
    ''' The count 4 covers bytes 5–8: the fixed 48, the letter B and the two key codes that Del_Logo
    ''' has already clamped.
    ''' </summary>
    Public Function GS_Open_Parenthesis_L_Fn66_CMD(KeyCode1 As Integer, KeyCode2 As Integer) As Byte()
        Dim SetArray(8) As Byte

        SetArray(0) = GS
        SetArray(1) = Open_Parenthesis
        SetArray(2) = L
        SetArray(3) = &H4
        SetArray(4) = 0
        SetArray(5) = 48
        SetArray(6) = B
        SetArray(7) = KeyCode1
        SetArray(8) = KeyCode2

        GS_Open_Parenthesis_L_Fn66_CMD = SetArray
    End Function

    '定義一個印章用的 功能可能要放置於在另一個區段
    Public Function GS_Open_Parenthesis_L_Fn69_CMD(KeyCode1 As Integer, KeyCode2 As Integer, Width As Integer, Height As Integer) As Byte()
        ' The count 6 covers bytes 5–10, and Width and Height are sent as single bytes.
        ' BCMD_PrintBMP is this command with both of them set to 1.
        Dim SetArray(10) As Byte

        SetArray(0) = GS
        SetArray(1) = Open_Parenthesis
        SetArray(2) = L
        SetArray(3) = &H6
        SetArray(4) = 0
        SetArray(5) = 48
        SetArray(6) = E
        SetArray(7) = KeyCode1
        SetArray(8) = KeyCode2
        SetArray(9) = Width
        SetArray(10) = Height

        GS_Open_Parenthesis_L_Fn69_CMD = SetArray
    End Function

    ''' <summary>
    ''' The caller supplies an already split pair; Locate passes the low and high bytes it computed
    ''' with Mod 256 and Int(/256).
    ''' </summary>
    Public Function GS_Dollar_Sign_CMD(L_Position As Integer, H_Position As Integer) As Byte()

        Dim SetArray(3) As Byte

        SetArray(0) = GS
        SetArray(1) = Dollar_Sign
        SetArray(2) = L_Position
        SetArray(3) = H_Position

        GS_Dollar_Sign_CMD = SetArray
    End Function

    Public Function ESC_Dollar_Sign_CMD(L_Position As Integer, H_Position As Integer) As Byte()

        Dim SetArray(3) As Byte

        SetArray(0) = ESC
        SetArray(1) = Dollar_Sign
        SetArray(2) = L_Position
        SetArray(3) = H_Position

        ESC_Dollar_Sign_CMD = SetArray
    End Function
    ''' <summary>
    ''' SetOn_Off is multiplied by 15, so 1 sends 15 and 0 sends 0 after GS a, the same bytes as
    ''' GS_aa_CMD(15) or GS_aa_CMD(0). Values above 17 overflow, since 18 × 15 = 270.
    ''' </summary>
    Public Function ESC_ASB_CMD(SetOn_Off As Integer) As Byte()

        Dim BitMaskArr(2) As Byte

        Dim ShiftVal As Integer = SetOn_Off * 15

        BitMaskArr(0) = GS
        BitMaskArr(1) = &H61
        BitMaskArr(2) = ShiftVal

        ESC_ASB_CMD = BitMaskArr
    End Function

#Region "HRI常用設定指令"

    ''' <summary>
    ''' General form of the barcode builders, with ASCII conversion and a single length byte as in
    ''' BCMD_Barcode_39. The comments below list 49, 69 and 73 as BarcodeType values.
    ''' BCMD_Barcode_128 adds two prefix bytes that this builder does not.
    ''' </summary>
    Public Function ESC_Barcode_CMD(HRI As Integer, FontType As Integer, Height As Integer, Width As Integer, BarcodeType As Integer, PrintData As String) As Byte()

        Dim SetArray() As Byte
        Dim i As Integer, DataLen As Integer
        Dim sBArray() As Byte
        sBArray = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.ASCII, System.Text.Encoding.Default.GetBytes(PrintData))
        DataLen = sBArray.Length
        ReDim SetArray(DataLen + 15)

        SetArray(0) = GS
        SetArray(1) = &H48
        SetArray(2) = HRI 'Print Code Under the Barcode
        SetArray(3) = GS
        SetArray(4) = &H66
        SetArray(5) = FontType
        SetArray(6) = GS
        SetArray(7) = &H68
        SetArray(8) = Height
        SetArray(9) = GS
        SetArray(10) = &H77
        SetArray(11) = Width
        SetArray(12) = GS
        SetArray(13) = &H6B
        SetArray(14) = BarcodeType
        SetArray(15) = DataLen
        For i = 0 To DataLen - 1
            SetArray(16 + i) = sBArray(i)
        Next

        ESC_Barcode_CMD = SetArray
    End Function

#End Region
    'JAN:49
    'CODE39:69
    'CODE128:73

    Public Function ESC_CancelPage_CMD() As Byte
        ' Returns a single Byte rather than an array, so it has to be wrapped in an array before
        ' it can go through Add_Array.
        ESC_CancelPage_CMD = &H18
    End Function
    Public Function ESC_ClearBuffer_CMD() As Byte()
        ' A fixed ten-byte sequence, allocated afresh on each call, so a caller may change the
        ' returned array without affecting later calls.
        Dim SetArray(9) As Byte

        SetArray(0) = &H10
        SetArray(1) = &H14
        SetArray(2) = &H8
        SetArray(3) = &H1
        SetArray(4) = 3
        SetArray(5) = &H14
        SetArray(6) = 1
        SetArray(7) = 6
        SetArray(8) = 2
        SetArray(9) = 8


        ESC_ClearBuffer_CMD = SetArray
    End Function

    Public Function ESC_CutPaper_CMD(M As Integer, N As Integer) As Byte()

        ' Same branching as GS_V_CMD: M values 0, 1, 48 and 49 give three bytes and drop N, and
        ' every other value appends N.
        If M = 48 Or M = 49 Or M = 0 Or M = 1 Then
            Dim BArray(2) As Byte
            BArray(0) = GS
            BArray(1) = V
            BArray(2) = M
            ESC_CutPaper_CMD = BArray
        Else
            Dim BArray(3) As Byte
            BArray(0) = GS
            BArray(1) = V
            BArray(2) = M
            BArray(3) = N
            ESC_CutPaper_CMD = BArray
        End If

    End Function

    Public Function ESC_DLE_ENQ_CMD(Fn As Integer) As Byte()

        Dim BArray(2) As Byte
        BArray(0) = &H10 'DLE
        BArray(1) = &H5
        BArray(2) = Fn

        ESC_DLE_ENQ_CMD = BArray

    End Function

    ''' <summary>
    ''' Differs from ESC_DLE_ENQ_CMD only in the second byte (&amp;H4 instead of &amp;H5); both send
    ''' Fn unchecked as the third byte.
    ''' </summary>
    Public Function ESC_DLE_EOT_CMD(Fn As Integer) As Byte()
        Dim BArray(2) As Byte
        BArray(0) = &H10 'DLE
        BArray(1) = &H4
        BArray(2) = Fn

        ESC_DLE_EOT_CMD = BArray
    End Function

    Public Function ESC_Init_CMD() As Byte()
        Dim BArray(1) As Byte
        BArray(0) = ESC
        BArray(1) = &H40
        ESC_Init_CMD = BArray
    End Function

    'Row: 0~99
    'Col: 1~40
    Public Function ESC_Locate_Bar_CMD(Row As Decimal, Col As Integer) As Byte()
        ' Columns are 12 units apart with Col 1 at 0, and rows are 30 units apart with a fixed
        ' 34-unit shift. Row = 2 and Col = 5 give a vertical 94 and a horizontal 48. Row is
        ' Decimal, so 2.5 gives 109.
        Dim BArray(7) As Byte
        Dim NL As Integer
        Dim NH As Integer
        Dim GSNL As Integer
        Dim GSNH As Integer
        NL = ((Col - 1) * 12) Mod 256
        NH = Int(((Col - 1) * 12) / 256)

        GSNL = ((Row * 30) + 34) Mod 256
        GSNH = Int(((Row * 30) + 34) / 256)

        BArray(0) = ESC
        BArray(1) = &H24 '$
        BArray(2) = NL
        BArray(3) = NH

        BArray(4) = GS
        BArray(5) = &H24 '$
        BArray(6) = GSNL
        BArray(7) = GSNH
        ESC_Locate_Bar_CMD = BArray
    End Function

    'Row: 0~99
    'Col: 1~40
    Public Function ESC_Locate_CMD(Row As Integer, Col As Integer) As Byte()
        ' Rows are 26 units apart here with no offset. Row = 10 gives 260, so GSNL = 4 and GSNH =
        ' 1; Col = 40 gives 468, so NL = 212 and NH = 1.
        Dim BArray(7) As Byte
        Dim NL As Integer
        Dim NH As Integer
        Dim GSNL As Integer
        Dim GSNH As Integer
        NL = ((Col - 1) * 12) Mod 256
        NH = Int(((Col - 1) * 12) / 256)

        GSNL = ((Row * 26)) Mod 256
        GSNH = Int(((Row * 26)) / 256)

        BArray(0) = ESC
        BArray(1) = &H24 '$
        BArray(2) = NL
        BArray(3) = NH

        BArray(4) = GS
        BArray(5) = &H24 '$
        BArray(6) = GSNL
        BArray(7) = GSNH
        ESC_Locate_CMD = BArray
    End Function

    Public Function ESC_Locate_QR_CMD(Row As Integer, Col As Integer) As Byte()
        Dim BArray(7) As Byte
        Dim NL As Integer
        Dim NH As Integer
        Dim GSNL As Integer
        Dim GSNH As Integer
        NL = ((Col - 1) * 12) Mod 256
        NH = Int(((Col - 1) * 12) / 256)

        ' Rows are 30 units apart and shifted 14 units up, so Row must be at least 1 to keep the
        ' value non-negative. Row = 1 gives 16, while Row = 0 gives -14, which overflows on the
        ' Byte assignment.
        GSNL = ((Row * 30) - 14) Mod 256
        GSNH = Int(((Row * 30) - 14) / 256)

        BArray(0) = ESC
        BArray(1) = &H24 '$
        BArray(2) = NL
        BArray(3) = NH

        BArray(4) = GS
        BArray(5) = &H24 '$
        BArray(6) = GSNL
        BArray(7) = GSNH
        ESC_Locate_QR_CMD = BArray
    End Function

    ''' <summary>
    ''' Same 21-byte layout as BCMD_T70PageMode, but without error handling, so an overflowing high
    ''' byte raises to the caller. Length = 100 gives 800, so GSNL = 32 and GSNH = 3.
    ''' </summary>
    Public Function ESC_PageSet_CMD(Width As Integer, Length As Decimal, Direction As Integer) As Byte()
        Dim L As Integer
        Dim H As Integer
        Dim GSNL As Integer
        Dim GSNH As Integer
        L = Width * 8 Mod 256
        H = Int(Width * 8 / 256)
        GSNL = Length * 8 Mod 256
        GSNH = Int(Length * 8 / 256)

        Dim BArray(20) As Byte
        BArray(0) = ESC
        BArray(1) = &H40

        BArray(2) = ESC
        BArray(3) = &H4C

        BArray(4) = GS
        BArray(5) = &H50
        BArray(6) = 0
        BArray(7) = 0

        BArray(8) = ESC
        BArray(9) = &H57
        BArray(10) = 0
        BArray(11) = 0
        BArray(12) = 0
        BArray(13) = 0
        BArray(14) = L
        BArray(15) = H
        BArray(16) = GSNL
        BArray(17) = GSNH

        BArray(18) = ESC
        BArray(19) = &H54
        BArray(20) = Direction

        ESC_PageSet_CMD = BArray
    End Function


    'Emphasized: 0(Off), 1(On)
    'DoubleW(1~6), DoubleH(1~6)   
    Public Function ESC_Prn_CMD(Row As Decimal, Col As Integer, FontType As Integer, Emphasized As Integer, DoubleH As Integer, DoubleW As Integer, UnderLine As Integer, PrintData As String) As Byte()

        ' Both branches write the GS $ vertical pair (Row × 30) first and the ESC $ horizontal
        ' pair ((Col - 1) × 12) second, then three style commands and the text, so each result is
        ' 17 + DataLen bytes.
        Dim i As Integer, DataLen As Integer
        Dim M As Integer
        Dim nStyle As Integer
        Dim sBArray() As Byte
        ' The text is encoded in the Default code page without conversion, so DataLen counts
        ' encoded bytes and a double-byte character takes two slots.
        sBArray = System.Text.Encoding.Default.GetBytes(PrintData)
        DataLen = sBArray.Length
        Dim GSNL As Integer
        Dim GSNH As Integer
        GSNL = ((Row * 30)) Mod 256
        GSNH = Int(((Row * 30)) / 256)

        Dim NL As Integer
        Dim NH As Integer
        NL = ((Col - 1) * 12) Mod 256
        NH = Int(((Col - 1) * 12) / 256)

        ' Any DoubleW or DoubleH above 1 selects this branch. The GS ! byte carries DoubleH in the
        ' low nibble and DoubleW in the high nibble, so DoubleH = 2 and DoubleW = 3 give 2 + 48 =
        ' 50. FontType is not used on this path.
        If DoubleW > 1 Or DoubleH > 1 Then
            Dim BArray(16 + DataLen) As Byte

            M = 1 * DoubleH + 16 * DoubleW
            nStyle = Emphasized
            UnderLine = UnderLine

            BArray(0) = GS
            BArray(1) = &H24
            BArray(2) = GSNL
            BArray(3) = GSNH

            BArray(4) = ESC
            BArray(5) = &H24
            BArray(6) = NL
            BArray(7) = NH

            BArray(8) = ESC
            BArray(9) = &H45
            BArray(10) = nStyle

            BArray(11) = ESC
            BArray(12) = &H2D
            BArray(13) = UnderLine

            BArray(14) = GS
            BArray(15) = &H21
            BArray(16) = M

            For i = 1 To DataLen '資料字元
                BArray(16 + i) = sBArray(i - 1)
            Next
            ESC_Prn_CMD = BArray
        Else
            Dim BArray(16 + DataLen) As Byte

            ' On this path DoubleH and DoubleW act as 0/1 flags spread over three bytes. FontType
            ' 0 with Emphasized, DoubleH, DoubleW and UnderLine all 1 gives M = 17, nStyle = 8 +
            ' 16 + 32 + 128 = 184 and an FS ! byte of 4 + 8 + 128 = 140.
            M = 1 * DoubleH + 16 * DoubleW
            nStyle = 1 * FontType + 8 * Emphasized + 16 * DoubleH + 32 * DoubleW + 128 * UnderLine
            ' UnderLine is reused to hold the FS ! byte; its own value is folded into that byte
            ' before the variable is overwritten.
            UnderLine = 4 * DoubleW + 8 * DoubleH + 128 * UnderLine

            BArray(0) = GS
            BArray(1) = &H24
            BArray(2) = GSNL
            BArray(3) = GSNH

            BArray(4) = ESC
            BArray(5) = &H24
            BArray(6) = NL
            BArray(7) = NH

            BArray(8) = GS
            BArray(9) = &H21
            BArray(10) = M 'X

            BArray(11) = ESC
            BArray(12) = &H21
            BArray(13) = nStyle 'Y

            BArray(14) = FS
            BArray(15) = &H21
            BArray(16) = UnderLine

            For i = 1 To DataLen
                BArray(16 + i) = sBArray(i - 1)
            Next
            ESC_Prn_CMD = BArray
        End If

    End Function


    Public Function ESC_ProcessID_CMD(D1 As Integer, D2 As Integer, D3 As Integer, D4 As Integer) As Byte()

        ' The count 6 covers bytes 5–10: two fixed 48s and the four caller bytes D1–D4, each of
        ' which must lie in 0–255.
        Dim SetArray(10) As Byte

        SetArray(0) = GS
        SetArray(1) = Open_Parenthesis
        SetArray(2) = H
        SetArray(3) = &H6
        SetArray(4) = 0
        SetArray(5) = 48
        SetArray(6) = 48
        SetArray(7) = D1
        SetArray(8) = D2
        SetArray(9) = D3
        SetArray(10) = D4

        ESC_ProcessID_CMD = SetArray
    End Function


    'QRCode UTF8
    Public Function ESC_QRCode_UTF8(QRModel As Integer, QRSize As Integer, QRErrorLevel As Integer, PrintData As String) As Byte()

        Dim sBArray() As Byte
        ' Encodes straight to UTF-8, so DataLen is the UTF-8 byte count. Two common Chinese
        ' characters take 6 bytes, which gives nL = 9.
        sBArray = System.Text.Encoding.UTF8.GetBytes(PrintData)
        Dim DataLen As Integer = sBArray.Length
        Dim nL As Integer
        Dim nH As Integer

        nL = (DataLen + 3) Mod 256
        nH = Int((DataLen + 3) / 256)

        'block size
        Dim BArray(DataLen + 40) As Byte

        ' The layout matches BCMD_QRCode exactly; only the model, size and error level come from
        ' the caller, written unchecked at indices 7, 16 and 24.
        BArray(0) = GS
        BArray(1) = Open_Parenthesis
        BArray(2) = &H6B
        BArray(3) = &H4
        BArray(4) = 0
        BArray(5) = 49
        BArray(6) = &H41
        BArray(7) = QRModel 'Value 49 or 50...235
        BArray(8) = 0

        BArray(9) = GS
        BArray(10) = Open_Parenthesis
        BArray(11) = &H6B
        BArray(12) = &H3
        BArray(13) = 0
        BArray(14) = 49
        BArray(15) = &H43
        BArray(16) = QRSize

        BArray(17) = GS
        BArray(18) = Open_Parenthesis
        BArray(19) = &H6B
        BArray(20) = 3
        BArray(21) = 0
        BArray(22) = 49
        BArray(23) = &H45
        BArray(24) = QRErrorLevel   'L=48,M=49,Q=50, H=51

        nL = (DataLen + 3) Mod 256
        nH = Int((DataLen + 3) / 256)

        BArray(25) = GS
        BArray(26) = Open_Parenthesis
        BArray(27) = &H6B
        BArray(28) = nL
        BArray(29) = nH
        BArray(30) = 49
        BArray(31) = &H50
        BArray(32) = &H30 'A, B, C, (Address=48, 49, 50)


        Dim i As Integer
        For i = 1 To DataLen
            BArray(32 + i) = sBArray(i - 1)
        Next

        BArray(33 + DataLen) = GS
        BArray(34 + DataLen) = Open_Parenthesis
        BArray(35 + DataLen) = &H6B
        BArray(36 + DataLen) = 3
        BArray(37 + DataLen) = 0
        BArray(38 + DataLen) = 49
        BArray(39 + DataLen) = &H51
        BArray(40 + DataLen) = &H30

        ESC_QRCode_UTF8 = BArray

    End Function

    Public Function ESC_QRCode_CMD(QRModel As Integer, QRSize As Integer, QRErrorLevel As Integer, PrintData As String) As Byte()

        Dim sBArray() As Byte
        ' The data goes out as Default code-page bytes instead of UTF-8; the rest of the array is
        ' built the same way as in ESC_QRCode_UTF8.
        sBArray = System.Text.Encoding.Default.GetBytes(PrintData)
        Dim DataLen As Integer = sBArray.Length
        Dim nL As Integer
        Dim nH As Integer

        nL = (DataLen + 3) Mod 256
        nH = Int((DataLen + 3) / 256)

        'block size
        Dim BArray(DataLen + 40) As Byte

        BArray(0) = GS
        BArray(1) = Open_Parenthesis
        BArray(2) = &H6B
        BArray(3) = &H4
        BArray(4) = 0
        BArray(5) = 49
        BArray(6) = &H41
        BArray(7) = QRModel 'Value 49 or 50...235
        BArray(8) = 0

        BArray(9) = GS
        BArray(10) = Open_Parenthesis
        BArray(11) = &H6B
        BArray(12) = &H3
        BArray(13) = 0
        BArray(14) = 49
        BArray(15) = &H43
        BArray(16) = QRSize

        BArray(17) = GS
        BArray(18) = Open_Parenthesis
        BArray(19) = &H6B
        BArray(20) = 3
        BArray(21) = 0
        BArray(22) = 49
        BArray(23) = &H45
        BArray(24) = QRErrorLevel    'L=48,M=49,Q=50, H=51

        nL = (DataLen + 3) Mod 256
        nH = Int((DataLen + 3) / 256)

        BArray(25) = GS
        BArray(26) = Open_Parenthesis
        BArray(27) = &H6B
        BArray(28) = nL
        BArray(29) = nH
        BArray(30) = 49
        BArray(31) = &H50
        BArray(32) = &H30 'A, B, C, (Address=48, 49, 50)


        Dim i As Integer
        For i = 1 To DataLen
            BArray(32 + i) = sBArray(i - 1)
        Next

        BArray(33 + DataLen) = GS
        BArray(34 + DataLen) = Open_Parenthesis
        BArray(35 + DataLen) = &H6B
        BArray(36 + DataLen) = 3
        BArray(37 + DataLen) = 0
        BArray(38 + DataLen) = 49
        BArray(39 + DataLen) = &H51
        BArray(40 + DataLen) = &H30


        ESC_QRCode_CMD = BArray


    End Function

    Public Function ESC_Send_Counter_CMD(num As Integer) As Byte()
        Dim sL As Integer
        Dim sM As Integer
        Dim sH As Integer
        Dim SetArray() As Byte
        Dim LenEL = "000"
        Dim sRE As String
        ' num is written as three ASCII digits: Str(7) is " 7", LTrim gives "7", and Right("000" &
        ' "7", 3) gives "007". Values above 999 keep only their last three digits, so 1234 sends
        ' "234".
        sRE = Right(LenEL & LTrim(Str(num)), 3)

        ' Mid with only a start position returns the rest of the string and Asc reads its first
        ' character, so each line picks one digit. "007" gives sL = 48, sM = 48 and sH = 55.
        sL = Asc(Mid(sRE, 1))
        sM = Asc(Mid(sRE, 2))
        sH = Asc(Mid(sRE, 3))
        ReDim SetArray(10)
        ' The result equals ESC_ProcessID_CMD(&H20, sL, sM, sH): the same GS ( H framing and
        ' count, with &H30 fixed at byte 6 and &H20 at byte 7.
        SetArray(0) = GS
        SetArray(1) = Open_Parenthesis
        SetArray(2) = H
        SetArray(3) = &H6
        SetArray(4) = 0
        SetArray(5) = 48
        SetArray(6) = &H30
        SetArray(7) = &H20
        SetArray(8) = sL
        SetArray(9) = sM
        SetArray(10) = sH

        ESC_Send_Counter_CMD = SetArray
    End Function
#End Region


End Module
