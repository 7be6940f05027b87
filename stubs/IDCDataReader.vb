' Stand-in for the maker's reader interface (Calrevel.Data.IDCDataReader), which can't be had here.
' The point-of-sale hands one in; DCDataReader below implements it over any System.Data.IDataReader.
' A NULL gives "" for a string, 0 for a number and the caller's default for a date.
Imports System.Globalization

Namespace Calrevel.Data

    Public Interface IDCDataReader
        Function Read() As Boolean
        Function NextResult() As Boolean
        Function GetString(ByVal column As String) As String
        Function GetString(ByVal ordinal As Integer) As String
        Function GetInt16(ByVal column As String) As Short
        Function GetInt32(ByVal column As String) As Integer
        Function GetDecimal(ByVal column As String) As Decimal
        Function GetDateTime(ByVal column As String, ByVal defaultValue As Date) As Date
        Function GetOrdinal(ByVal column As String) As Integer
    End Interface

    Public Class DCDataReader
        Implements IDCDataReader

        Private ReadOnly m_Reader As IDataReader

        Public Sub New(ByVal reader As IDataReader)
            m_Reader = reader
        End Sub

        Public Function Read() As Boolean Implements IDCDataReader.Read
            Return m_Reader.Read()
        End Function

        Public Function NextResult() As Boolean Implements IDCDataReader.NextResult
            Return m_Reader.NextResult()
        End Function

        Public Function GetOrdinal(ByVal column As String) As Integer Implements IDCDataReader.GetOrdinal
            Return m_Reader.GetOrdinal(column)
        End Function

        Public Function GetString(ByVal ordinal As Integer) As String Implements IDCDataReader.GetString
            Return Convert.ToString(Value(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Function GetString(ByVal column As String) As String Implements IDCDataReader.GetString
            Return GetString(GetOrdinal(column))
        End Function

        Public Function GetInt16(ByVal column As String) As Short Implements IDCDataReader.GetInt16
            Return Convert.ToInt16(Value(GetOrdinal(column)), CultureInfo.InvariantCulture)
        End Function

        Public Function GetInt32(ByVal column As String) As Integer Implements IDCDataReader.GetInt32
            Return Convert.ToInt32(Value(GetOrdinal(column)), CultureInfo.InvariantCulture)
        End Function

        Public Function GetDecimal(ByVal column As String) As Decimal Implements IDCDataReader.GetDecimal
            Return Convert.ToDecimal(Value(GetOrdinal(column)), CultureInfo.InvariantCulture)
        End Function

        Public Function GetDateTime(ByVal column As String, ByVal defaultValue As Date) As Date Implements IDCDataReader.GetDateTime
            Dim result As Object = Value(GetOrdinal(column))
            If result Is Nothing Then Return defaultValue
            Return Convert.ToDateTime(result, CultureInfo.InvariantCulture)
        End Function

        ' Nothing for a NULL, which the Convert calls above turn into "" or 0.
        Private Function Value(ByVal ordinal As Integer) As Object
            If m_Reader.IsDBNull(ordinal) Then Return Nothing
            Return m_Reader.GetValue(ordinal)
        End Function

    End Class

End Namespace
