Option Compare Text

''' <summary>
''' A separate type lets callers catch communication failures apart from other application errors.
''' </summary>
Friend Class CommException
    Inherits ApplicationException

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CommException" /> class.
    ''' </summary>
    ''' <param name="Reason">The reason for the exception.</param>
    Public Sub New(ByVal Reason As String)
        MyBase.New(Reason)
    End Sub

End Class
