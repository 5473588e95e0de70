Option Compare Text

''' <summary>
''' The store's operating day, store and point settings that the server and the slips share.
''' </summary>
Module bmBK3
    Public gOPDate As String = ""
    Public gStoreID As String = ""
    Public gdVIPPointRate As Double = 0

    ''' <summary>
    ''' An amount rounded to the decimals of gAmtFmt, as RoundFS does.
    ''' </summary>
    Public Function TrimAmtFS(pdValue As Decimal) As Decimal
        Return RoundFS(pdValue)
    End Function
End Module
