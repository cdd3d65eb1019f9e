' Reads string settings from CONFIG.xml in the CPDDAXMLTemplate folder under the application base
' directory, loading the file again on each lookup. The two-argument overload falls back to its
' default whenever the one-argument lookup yields an empty string.
Imports System.IO

Public Class ConfigLoader
    Private Shared _workingDirectory As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CPDDAXMLTemplate")
    Public Shared Function GetConfigurationValue(key As Object) As String
        Try
            Dim filePath As String = Path.Combine(_workingDirectory, "CONFIG.xml")
            Dim xmlDoc As XDocument = XDocument.Load(filePath)
            If xmlDoc IsNot Nothing Then
                ' Only the first ITEM under the CONFIG root with a matching KEY is used; a missing
                ' file or attribute lands in the Catch, which returns an empty string.
                Dim node As XElement = ( _
                    From item In xmlDoc.Elements("CONFIG").Elements("ITEM") _
                    Where item.Attribute("KEY").Value = key _
                ).FirstOrDefault()
                If node IsNot Nothing Then
                    Return node.Attribute("VALUE").Value
                End If
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetConfigurationValue(key As String, defaultValue As String) As String
        Try
            Dim value As String = ConfigLoader.GetConfigurationValue(key)
            If value <> "" Then
                Return value
            End If
            Return defaultValue
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

End Class
