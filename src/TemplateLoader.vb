' Locates and reads the XML template stored in a CPDDAXMLTemplate folder under the application
' base directory. GetTemplate loads TEMPLATE.XML from that folder and returns the DOCUMENT
' elements directly under the DOCUMENTS root. If the file is missing, it throws
' ApplicationException. Two helpers report the executing assembly's file path and its directory.
Imports System.IO

Public Class TemplateLoader
    ''' <summary>
    ''' Set once, when the class is first used.
    ''' </summary>
    Private Shared _workingDirectory As String = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "CPDDAXMLTemplate")

    ''' <summary>
    ''' Has no As clause, so callers receive the path typed as Object.
    ''' </summary>
    Public Shared Function WorkingDirectory()
        Return _workingDirectory
    End Function

    Public Shared Function GetTemplate() As List(Of XElement)
        Dim sTemplatePath As String = System.IO.Path.Combine(_workingDirectory, "TEMPLATE.XML")
        If (System.IO.File.Exists(sTemplatePath)) Then
            Dim xDoc As XDocument = XDocument.Load(sTemplatePath)
            ' Elements matches only direct children, so another root name yields an empty list.
            Return xDoc.Elements("DOCUMENTS").Elements("DOCUMENT").ToList()
        Else
            Throw New ApplicationException("Template file does not exist in " + sTemplatePath)
        End If

    End Function

    Public Shared Function GetPath1() As String
        Dim thisExe As System.Reflection.Assembly
        thisExe = System.Reflection.Assembly.GetExecutingAssembly()
        Dim path As String = thisExe.Location
        Return path
    End Function

    Public Shared Function GetPath2() As String
        Dim thisExe As System.Reflection.Assembly
        thisExe = System.Reflection.Assembly.GetExecutingAssembly()
        ' CodeBase is a URI string, and LocalPath turns it into a file path.
        Dim dll As New Uri(thisExe.CodeBase)
        Return System.IO.Path.GetDirectoryName(dll.LocalPath)
    End Function

End Class
