Imports System.Reflection
Imports System.Windows.Forms
Imports LorraTix

''' <summary>
''' The keypad dialogs, shown modally as the point-of-sale program shows them and driven from inside
''' by their own buttons and by keyboard messages to the text box.
''' </summary>
<Collection("LorraTix")>
Public Class KeypadTests
    ''' <summary>Shows the dialog (pShow) and runs pDrive on its UI thread once it is on screen.</summary>
    Private Shared Function Drive(ByVal f As Form, ByVal pDrive As Action, ByVal pShow As Func(Of Object)) As Object
        Env.Ready()
        Dim h As EventHandler = Nothing
        h = Sub()
                If Not f.Visible Then Return
                RemoveHandler f.VisibleChanged, h
                f.BeginInvoke(pDrive)
            End Sub
        AddHandler f.VisibleChanged, h
        Return pShow()
    End Function

    ''' <summary>Typed keys: WM_CHAR for each character, WM_KEYDOWN for Enter, as the keyboard sends them.</summary>
    Private Shared Sub Type(ByVal t As TextBox, ByVal psText As String, Optional ByVal pbEnter As Boolean = False)
        Dim wp As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each c As Char In psText
            wp.Invoke(t, {Message.Create(t.Handle, &H102, New IntPtr(AscW(c)), IntPtr.Zero)})
        Next
        If pbEnter Then wp.Invoke(t, {Message.Create(t.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero)})
    End Sub

    <Fact>
    Public Sub frmANumKey_ShowInput_takes_buttons_and_keyboard_and_Enter_confirms()
        Using f As New frmANumKey
            Dim s As String = ""
            Dim r = Drive(f, Sub()
                                 f.cmdKeyA.PerformClick() : f.cmdNum1.PerformClick() : f.cmdKey5.PerformClick()
                                 Type(f.txtKey, "b2", True)
                             End Sub, Function() f.ShowInput(s, "X"))
            Assert.Equal(True, r)
            Assert.Equal("XA1:b2", s)
        End Using
    End Sub

    <Fact>
    Public Sub fmANumKey_ShowInput_at_bottom_right_takes_buttons_and_keyboard_and_OK_confirms()
        Using f As New fmANumKey
            Dim s As String = "", right, bottom As Integer
            Dim r = Drive(f, Sub()
                                 right = f.Right : bottom = f.Bottom
                                 f.cmdA.PerformClick() : f.cmdNum00.PerformClick() : f.cmdKey2.PerformClick()
                                 Type(f.txtKey, "b")
                                 f.cmdOK.PerformClick()
                             End Sub, Function() f.ShowInput(s, "7"))
            Assert.Equal(True, r)
            Assert.Equal("7A00/b", s)
            Assert.Equal({Screen.PrimaryScreen.WorkingArea.Right, Screen.PrimaryScreen.WorkingArea.Bottom}, {right, bottom})
            Assert.Equal("確認", f.cmdOK.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Exit_returns_False_and_the_text_typed_so_far()
        For Each f As Object In New Form() {New frmANumKey, New fmANumKey}
            Dim s As String = ""
            Assert.Equal(False, Drive(f, Sub()
                                             f.cmdNum5.PerformClick()
                                             f.cmdExit.PerformClick()
                                         End Sub, Function() f.ShowInput(s)))
            Assert.Equal("5", s)
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub Back_drops_the_last_character_and_Clear_empties()
        For Each f As Object In New Form() {New frmANumKey, New fmANumKey}
            Dim seen As New List(Of String), s As String = ""
            Drive(f, Sub()
                         f.cmdBack.PerformClick() : f.cmdNum3.PerformClick() : seen.Add(f.txtKey.Text)
                         f.cmdClear.PerformClick() : f.cmdBack.PerformClick() : seen.Add(f.txtKey.Text)
                         f.cmdNum9.PerformClick() : f.cmdOK.PerformClick()
                     End Sub, Function() f.ShowInput(s, "AB12"))
            Assert.Equal({"AB13", "", "9"}, seen.Concat({s}))
            f.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub EnterPWD_masks_and_starts_empty_then_ShowInput2_shows_plain_text_and_its_label()
        Using f As New frmANumKey
            Dim s As String = "", mask As Char
            Dim r = Drive(f, Sub()
                                 mask = f.txtKey.PasswordChar
                                 f.cmdNum1.PerformClick() : f.cmdKeyZ.PerformClick() : f.cmdOK.PerformClick()
                             End Sub, Function() f.EnterPWD(s, "old"))
            Assert.Equal(True, r)
            Assert.Equal("1Z", s)
            Assert.Equal("*"c, mask)
            r = Drive(f, Sub()
                             mask = f.txtKey.PasswordChar
                             f.cmdNum4.PerformClick() : f.cmdOK.PerformClick()
                         End Sub, Function() f.ShowInput2(s, "Table", "1"))
            Assert.Equal(True, r)
            Assert.Equal("14", s)
            Assert.Equal(Chr(0), mask)
            Assert.Equal("Table", f.Text)
        End Using
    End Sub
End Class
