' Stands in for the maker's LiveDBLayer: turns a value into an SQL literal for PostgreSQL.
Imports System.Globalization

Public Class LiveServerADO

    Public Shared Function GetValueString(ByVal Value As Object) As String
        If TypeOf Value Is Date Then
            Return "'" & CDate(Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If
        Return "'" & CStr(Value).Replace("'", "''") & "'"
    End Function

End Class
