Namespace Pelravia.Bank.Common

    Public Class Util

        ''' <summary>
        ''' The enum's members in its order, each with Key its name and Value its number.
        ''' </summary>
        Public Shared Function GetEnumKeyValuePairs(ByVal enumType As Type) As List(Of KeyValuePair(Of String, Integer))
            Dim pairs As New List(Of KeyValuePair(Of String, Integer))
            For Each value As Object In [Enum].GetValues(enumType)
                pairs.Add(New KeyValuePair(Of String, Integer)([Enum].GetName(enumType, value), CInt(value)))
            Next
            Return pairs
        End Function

    End Class

End Namespace
