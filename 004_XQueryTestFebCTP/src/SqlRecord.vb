Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

''' <summary>
''' One row returned by SqlCommand.ExecuteRow. The values are copied out of the reader, so they can
''' still be read after the connection has run other commands.
''' </summary>
Public Class SqlRecord

    Private ReadOnly objValues() As Object

    Friend Sub New(ByVal values() As Object)
        objValues = values
    End Sub

    Public Function GetInt32(ByVal i As Integer) As Integer
        Return CInt(objValues(i))
    End Function

    Public Function GetString(ByVal i As Integer) As String
        Return CStr(objValues(i))
    End Function

    Public Function GetDateTime(ByVal i As Integer) As DateTime
        Return CDate(objValues(i))
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal
        Return CDec(objValues(i))
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean
        Return objValues(i) Is DBNull.Value
    End Function

End Class

Public Module SqlCommandExtensions

    ''' <summary>
    ''' Runs the command and returns its first row, or Nothing when there is none. The reader is
    ''' closed before it returns.
    ''' </summary>
    <Extension()> _
    Public Function ExecuteRow(ByVal cmd As SqlCommand) As SqlRecord
        Using rdr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SingleRow)
            If Not rdr.Read() Then Return Nothing
            Dim objValues(rdr.FieldCount - 1) As Object
            rdr.GetValues(objValues)
            Return New SqlRecord(objValues)
        End Using
    End Function

End Module
