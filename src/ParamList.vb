' Parses a semicolon-separated list of name=value pairs into a dictionary keyed by the trimmed,
' lower-cased name, and reads or sets values through the default property. The string constructor
' first runs the parameterless one to create both collections, then parses. The name list keeps
' every parsed name in input order.
Option Compare Text
Option Explicit On

Imports System.Collections.Generic

'kelas ini digunakan untuk parameter didalam DQUtils, termasuk untuk ambil assembly untuk pemilihan form dsb
<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="LorraTix.ParamList.set_Item(System.String,System.String)")> _
Public Class ParamList

#Region "member Data"
    Dim _paramStrig As String = ""
    Dim _paramList As List(Of String) = Nothing             'this used to maintain order in parameter list (used when this class enumarated)
    Dim _paramValue As IDictionary(Of String, String) = Nothing            'data dictionary for Parameter Name-Value
#End Region

#Region "constructors"
    Public Sub New()

        _paramList = New List(Of String)
        _paramValue = New SortedDictionary(Of String, String)

    End Sub

    Public Sub New(ByVal psParamString As String)
        Me.New()
        Me.ParsingString(psParamString)
    End Sub
#End Region

#Region "various methods"
    Private Sub ParsingString(ByVal psParamString As String)

        Dim lsNameValuePair() As String                 'contains one pair of name and value
        Dim lsParam() As String                         'array for name and value
        Dim lsNameValuePairItem As String

        Dim lsParamName As String
        Dim lsParamValue As String

        ' For example, "a=1; B = x=y" gives "a=1" and " B = x=y", which yield a→"1" and b→"x";
        ' text after a second '=' is dropped. An empty piece, from empty input or a trailing ';',
        ' adds an empty name.
        lsNameValuePair = psParamString.Split(New Char() {";"c})

        For lnIdx As Integer = 0 To lsNameValuePair.Count - 1
            lsNameValuePairItem = lsNameValuePair(lnIdx)
            lsParam = lsNameValuePairItem.Split(New Char() {"="c})
            lsParamName = Trim(lsParam(0))
            lsParamValue = ""
            If lsParam.Count > 1 Then
                lsParamValue = Trim((lsParam(1)))
            End If

            ' Duplicates are still listed here, with their original case.
            _paramList.Add(lsParamName)

            ' The first value of a repeated name wins.
            If Not (_paramValue.ContainsKey(lsParamName.ToLower)) Then _
            _paramValue.Add(lsParamName.ToLower, lsParamValue)

        Next lnIdx

    End Sub
#End Region

#Region "properties"
    Default Public Property Item(ByVal psParamName As String) As String
        Get
            ' A missing name and an empty value both return "".
            Dim lsParamName As String = psParamName.Trim.ToLower

            Return If(_paramValue.ContainsKey(lsParamName), _paramValue(lsParamName), "")
        End Get
        Set(ByVal value As String)
            Dim lsParamName As String = psParamName.Trim.ToLower

            ' An existing name keeps the value untrimmed, while a new name stores it trimmed and
            ' is never added to the ordered list.
            If _paramValue.ContainsKey(lsParamName) Then
                _paramValue(lsParamName) = value
            Else : _paramValue.Add(lsParamName, value.Trim)
            End If
        End Set
    End Property

#End Region
End Class
