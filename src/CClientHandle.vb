Partial Public Class CClientHandle
    Implements IDisposable

    ''' <summary>
    ''' Declared As Object, unlike miReturnOrderTime, so its use is late bound and arithmetic on it
    ''' needs a value convertible to a number at run time.
    ''' </summary>
    Private miMaxOrderTime As Object
    Private msJP2BIG5 As String
    ''' <summary>
    ''' With no handler attached, RaiseEvent Notify does nothing, so notifications are silently lost
    ''' until a listener subscribes.
    ''' </summary>
    Public Event Notify As NotifyEventHandler
    Private disposedValue As Boolean 'To detect redundant calls

    Const Version = "1.0"

    Private msPassCodeCheck As String
    Private msNoUpdCust As String
    Private msKPCheck As String
    Private miPortNo As Integer
    Private msOpenTableCheck As String
    Private msUTF8MODE As String
    Private msCntStr As String
    Private sockServer As System.Net.Sockets.TcpListener
    Private sockClient As System.Net.Sockets.TcpClient
    Private moFC As FitsConnection
    ''' <summary>
    ''' Typed as Byte, so it compares directly against raw socket bytes without any text encoding.
    ''' </summary>
    Const ENDCHAR As Byte = 3
    Private msErrFile As String
    Private mbHoldOrder As Boolean
    Const RECORD_END As String = ";"
    Private msPrintPO As String
    Private msCustCode As String
    Private msTCPPWD As String
    Private mvPrintKListENG As Object
End Class
