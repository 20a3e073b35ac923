Imports System.Data.SqlClient

Namespace Global.RenleTro.Data

    ''' <summary>
    ''' Typed command parameters, and column values read with a default for NULL.
    ''' </summary>
    Public NotInheritable Class SqlConnectionManager

        Public Shared Function AsSqlParameter(Name As String, Value As Integer) As SqlParameter
            Return New SqlParameter(Name, SqlDbType.Int) With {.Value = Value}
        End Function

        Public Shared Function AsSqlParameter(Name As String, Value As Long) As SqlParameter
            Return New SqlParameter(Name, SqlDbType.BigInt) With {.Value = Value}
        End Function

        Public Shared Function AsSqlParameter(Name As String, Value As UShort) As SqlParameter
            Return AsSqlParameter(Name, CInt(Value))
        End Function

        Public Shared Function AsSqlParameter(Name As String, Value As Double) As SqlParameter
            Return New SqlParameter(Name, SqlDbType.Float) With {.Value = Value}
        End Function

        ''' <summary>
        ''' Nothing is sent as NULL where the column takes NULL, and as an empty string where it doesn't.
        ''' </summary>
        Public Shared Function AsSqlParameter(Name As String, Value As String, Size As Integer, Nullable As Boolean) As SqlParameter
            Return New SqlParameter(Name, SqlDbType.NVarChar, Size) With {.Value = If(Value, If(Nullable, DBNull.Value, CObj(String.Empty)))}
        End Function

        ''' <summary>
        ''' An unset date (Date.MinValue) is sent as NULL where the column takes NULL.
        ''' </summary>
        Public Shared Function AsSqlParameter(Name As String, Value As Date, Nullable As Boolean) As SqlParameter
            Return New SqlParameter(Name, SqlDbType.DateTime) With {.Value = If(Nullable AndAlso Value = Date.MinValue, DBNull.Value, CObj(Value))}
        End Function

        Public Shared Function GetStringValue(Value As Object, DefaultValue As String, Optional Trim As Boolean = False) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
            Return If(Trim, Value.ToString().Trim(), Value.ToString())
        End Function

        Public Shared Function GetDateValue(Value As Object, DefaultValue As Date) As Date
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
            Return CDate(Value)
        End Function

        Public Shared Function GetIntegerValue(Value As Object, DefaultValue As Integer) As Integer
            If Value Is Nothing OrElse IsDBNull(Value) Then Return DefaultValue
            Return CInt(Value)
        End Function

    End Class

End Namespace
