Option Explicit On
Imports System.Windows.Forms

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Private miKPortLineSpace As Int32 = 110

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        ' Hiding rather than closing keeps this form and its settings alive for reuse.
        Me.Hide()
    End Sub

    Private Sub frmTM88II_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler

        Exit Sub
ErrorHandler:
        ErrorProc("Form_Load")
        ' Loading carries on after the failing statement once the error is reported.
        Resume Next
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        initForm()
    End Sub
End Class
