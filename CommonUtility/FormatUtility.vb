Imports System.Globalization

''' <summary>
''' Date text conversions between the worksheet's dd/MM/yyyy and the rules' yyyyMMdd. A text that
''' is not such a date is returned unchanged, or as Date.MinValue, so the calling rule fails with
''' its own message.
''' </summary>
Public Class FormatUtility
    Public Shared Function ConvertToYYYYMMDD(ByVal value As String) As String
        Dim d As DateTime
        If DateTime.TryParseExact(value, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End If
        Return value
    End Function

    Public Shared Function ConvertToDDMMYYYY(ByVal value As String) As String
        Dim d As DateTime
        If DateTime.TryParseExact(value, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End If
        Return value
    End Function

    Public Shared Function ConvertDDMMYYYYToDate(ByVal value As String) As DateTime
        Dim d As DateTime
        If DateTime.TryParseExact(value, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d
        End If
        Return Date.MinValue
    End Function
End Class
