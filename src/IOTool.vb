' Finds directories for the running program: AppliPath joins a file name to the folder of the
' executing assembly's CodeBase, and GetThisDir returns the current directory or that same
' assembly folder.
Imports System.IO
Imports System.Reflection

Public Class IOTool

    Public Sub New()

    End Sub

    Public Function AppliPath(ByVal MyFilename As String) As String
        Dim codeBase As String
        Dim programPath As String
        Dim fullPath As String

        codeBase = Assembly.GetExecutingAssembly().GetName().CodeBase
        programPath = Path.GetDirectoryName(codeBase)
        fullPath = Path.Combine(programPath, MyFilename)
        AppliPath = fullPath
    End Function


    ''' <summary>
    ''' If asking for the current directory throws, the assembly's CodeBase folder is used instead.
    ''' </summary>
    Public Shared Function GetThisDir() As String
        Try
            Return Directory.GetCurrentDirectory()
        Catch
            'Probably phone handle - fall through and grab from Assembly
        End Try

        ' Do the long way if phone handle
        Dim codeBase As String = Assembly.GetExecutingAssembly().GetName().CodeBase
        Return (New FileInfo(codeBase)).DirectoryName
    End Function

End Class
