' A modal on-screen keypad for entering text made of uppercase letters, four symbols and digits. A
' caller invokes ShowInput with an optional default, which preloads the text box and shows the
' form with ShowDialog. Each key button appends its text through KeyIn, which enforces the box's
' MaxLength. Clear and Back edit the text directly. OK and Exit both hide the form, which ends
' ShowDialog; they set the shared mbInputOK flag, which ShowInput turns into its result, while the
' typed text is written back through the ByRef argument in every case.
Option Compare Text

Public Class fmANumKey
    ''' <summary>
    ''' Default text for the box; ShowInput sets it before ShowDialog so the first-time Load path
    ''' through initForm reads the same value.
    ''' </summary>
    Dim msDefault As String = ""
    ''' <summary>
    ''' True only after OK is clicked; it is reset before each showing, so closing the window any
    ''' other way leaves it False.
    ''' </summary>
    Dim mbInputOK As Boolean = False        '是否可以取值
    Sub New()

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

    End Sub
    '初始化本Form
    Private Sub initForm()
        Me.Cursor = Cursors.WaitCursor
        txtKey.Text = msDefault
        ' Puts the caret after the last character of the preloaded text.
        txtKey.SelectionStart = Len(txtKey.Text)
        mbInputOK = False
        bmBase.RBottomForm(Me)
        bmBase.initCaption(Me)
        Me.Cursor = Cursors.Default
    End Sub

    '載入輸入視窗
    Private Sub fmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load is raised only the first time an instance is shown; ShowInput sets the text and
        ' flag again for a reused instance.
        initForm()
    End Sub

    '離開鍵程式
    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        ' Marks the entry as cancelled; hiding rather than closing ends ShowDialog and returns
        ' control to ShowInput with the form kept for reuse.
        mbInputOK = False
        Me.Hide()
    End Sub

    '清除輸入值
    Private Sub cmdClear_Click(sender As Object, e As EventArgs) Handles cmdClear.Click
        ' Clearing leaves mbInputOK unchanged, so pressing OK afterwards returns an empty string
        ' as accepted.
        txtKey.Text = ""
    End Sub

    '刪除按鍵程式
    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        Dim lsTemp = txtKey.Text
        Dim liLen = txtKey.TextLength
        ' Mid with a length of -1 would raise an error, so an empty box is left alone.
        If liLen > 0 Then
            ' Keeps characters 1 through length-1, so "AB1" becomes "AB".
            lsTemp = Mid(lsTemp, 1, liLen - 1)
            txtKey.Text = lsTemp
        End If
    End Sub

    '按鍵開始放進TEXTBOX裡
    Private Sub KeyIn(psKey As String)
        Dim lsTemp As String = ""
        lsTemp = txtKey.Text & psKey
        ' The whole addition is rejected if it would pass MaxLength, with no partial add: with
        ' MaxLength 5 and "1234" in the box, "00" would make 6 characters, so the box stays "1234"
        ' rather than becoming "12340".
        If Len(lsTemp) <= txtKey.MaxLength Then
            txtKey.Text = lsTemp
        End If
    End Sub
    '共26個英文按鍵值
    Private Sub cmdA_Click(sender As Object, e As EventArgs) Handles cmdA.Click
        ' Each letter button appends one uppercase character, subject to the same length check.
        KeyIn("A")
    End Sub
    Private Sub cmdB_Click(sender As Object, e As EventArgs) Handles cmdB.Click
        KeyIn("B")
    End Sub

    Private Sub cmdC_Click(sender As Object, e As EventArgs) Handles cmdC.Click
        KeyIn("C")
    End Sub

    Private Sub cmdD_Click(sender As Object, e As EventArgs) Handles cmdD.Click
        KeyIn("D")
    End Sub

    Private Sub cmdE_Click(sender As Object, e As EventArgs) Handles cmdE.Click
        KeyIn("E")
    End Sub

    Private Sub cmdF_Click(sender As Object, e As EventArgs) Handles cmdF.Click
        KeyIn("F")
    End Sub

    Private Sub cmdG_Click(sender As Object, e As EventArgs) Handles cmdG.Click
        KeyIn("G")
    End Sub

    Private Sub cmdH_Click(sender As Object, e As EventArgs) Handles cmdH.Click
        KeyIn("H")
    End Sub

    Private Sub cmdI_Click(sender As Object, e As EventArgs) Handles cmdI.Click
        KeyIn("I")
    End Sub

    Private Sub cmdJ_Click(sender As Object, e As EventArgs) Handles cmdJ.Click
        KeyIn("J")
    End Sub

    Private Sub cmdK_Click(sender As Object, e As EventArgs) Handles cmdK.Click
        KeyIn("K")
    End Sub

    Private Sub cmdL_Click(sender As Object, e As EventArgs) Handles cmdL.Click
        KeyIn("L")
    End Sub

    Private Sub cmdM_Click(sender As Object, e As EventArgs) Handles cmdM.Click
        KeyIn("M")
    End Sub

    Private Sub cmdN_Click(sender As Object, e As EventArgs) Handles cmdN.Click
        KeyIn("N")
    End Sub

    Private Sub cmdO_Click(sender As Object, e As EventArgs) Handles cmdO.Click
        KeyIn("O")
    End Sub

    Private Sub cmdP_Click(sender As Object, e As EventArgs) Handles cmdP.Click
        KeyIn("P")
    End Sub

    Private Sub cmdQ_Click(sender As Object, e As EventArgs) Handles cmdQ.Click
        KeyIn("Q")
    End Sub

    Private Sub cmdR_Click(sender As Object, e As EventArgs) Handles cmdR.Click
        KeyIn("R")
    End Sub

    Private Sub cmdS_Click(sender As Object, e As EventArgs) Handles cmdS.Click
        KeyIn("S")
    End Sub

    Private Sub cmdT_Click(sender As Object, e As EventArgs) Handles cmdT.Click
        KeyIn("T")
    End Sub

    Private Sub cmdU_Click(sender As Object, e As EventArgs) Handles cmdU.Click
        KeyIn("U")
    End Sub

    Private Sub cmdV_Click(sender As Object, e As EventArgs) Handles cmdV.Click
        KeyIn("V")
    End Sub

    Private Sub cmdW_Click(sender As Object, e As EventArgs) Handles cmdW.Click
        KeyIn("W")
    End Sub

    Private Sub cmdX_Click(sender As Object, e As EventArgs) Handles cmdX.Click
        KeyIn("X")
    End Sub

    Private Sub cmdY_Click(sender As Object, e As EventArgs) Handles cmdY.Click
        KeyIn("Y")
    End Sub

    Private Sub cmdZ_Click(sender As Object, e As EventArgs) Handles cmdZ.Click
        KeyIn("Z")
    End Sub
    '共4個符號鍵
    Private Sub cmdKey1_Click(sender As Object, e As EventArgs) Handles cmdKey1.Click
        ' Symbol keys go through KeyIn like the letters, so they count toward MaxLength.
        KeyIn("%")
    End Sub

    Private Sub cmdKey2_Click(sender As Object, e As EventArgs) Handles cmdKey2.Click
        KeyIn("/")
    End Sub

    Private Sub cmdKey3_Click(sender As Object, e As EventArgs) Handles cmdKey3.Click
        KeyIn(".")
    End Sub

    Private Sub cmdKey4_Click(sender As Object, e As EventArgs) Handles cmdKey4.Click
        KeyIn("-")
    End Sub
    '共10個數字鍵值
    Private Sub cmdNum0_Click(sender As Object, e As EventArgs) Handles cmdNum0.Click
        KeyIn("0")
    End Sub
    Private Sub cmdNum00_Click(sender As Object, e As EventArgs) Handles cmdNum00.Click
        ' Adds two characters at once, so near the limit it can be refused when a single "0" would
        ' still fit.
        KeyIn("00")
    End Sub
    Private Sub cmdNum1_Click(sender As Object, e As EventArgs) Handles cmdNum1.Click
        KeyIn("1")
    End Sub

    Private Sub cmdNum2_Click(sender As Object, e As EventArgs) Handles cmdNum2.Click
        KeyIn("2")
    End Sub

    Private Sub cmdNum3_Click(sender As Object, e As EventArgs) Handles cmdNum3.Click
        KeyIn("3")
    End Sub
    Private Sub cmdNum4_Click(sender As Object, e As EventArgs) Handles cmdNum4.Click
        KeyIn("4")
    End Sub
    Private Sub cmdNum5_Click(sender As Object, e As EventArgs) Handles cmdNum5.Click
        KeyIn("5")
    End Sub
    Private Sub cmdNum6_Click(sender As Object, e As EventArgs) Handles cmdNum6.Click
        KeyIn("6")
    End Sub
    Private Sub cmdNum7_Click(sender As Object, e As EventArgs) Handles cmdNum7.Click
        KeyIn("7")
    End Sub
    Private Sub cmdNum8_Click(sender As Object, e As EventArgs) Handles cmdNum8.Click
        KeyIn("8")
    End Sub
    Private Sub cmdNum9_Click(sender As Object, e As EventArgs) Handles cmdNum9.Click
        KeyIn("9")
    End Sub
    '共2個功能按鍵
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' The flag is set before Hide, so ShowInput sees True once ShowDialog returns.
        mbInputOK = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns a boxed Boolean as Object: True only when OK
    ''' ended the dialog. psInputText always receives the current text.
    ''' </summary>
    Public Function ShowInput(ByRef psInputText As String, Optional psDefault As String = "")
        Dim lsReturnButton = False
        msDefault = psDefault
        ' These resets must run before ShowDialog, so a reused instance starts from the new
        ' default and an unset flag.
        txtKey.Text = msDefault
        txtKey.SelectionStart = Len(txtKey.Text)
        mbInputOK = False
        Try
            ' Any exception raised while the dialog runs is swallowed; the current text is still
            ' returned, as not accepted.
            ShowDialog()
        Catch ex As Exception
            mbInputOK = False
        End Try
        ' The text is copied out even after Exit or an error, so callers must check the return
        ' value before using it.
        psInputText = txtKey.Text
        If mbInputOK = True Then
            lsReturnButton = True
        End If
        Return lsReturnButton
    End Function

End Class
