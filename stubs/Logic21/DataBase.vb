' Stand-in for the Logic21 data library, which no package registry serves: only the one
' extension that the invoicing code calls on its SqlDataReaders.
Imports System.Data
Imports System.Runtime.CompilerServices

Namespace Logic21.DataBase

    Public Module DataBaseExtensions

        ''' <summary>
        ''' The column's value at that ordinal as text, whatever its SQL type; NULL reads as "".
        ''' An ordinal the reader does not have throws as the reader itself does.
        ''' </summary>
        <Extension()>
        Public Function ReadString(ByVal reader As IDataRecord, ByVal ordinal As Integer) As String
            Dim value As Object = reader.GetValue(ordinal)
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return ""
            Return Convert.ToString(value)
        End Function

    End Module

End Namespace
