''' <summary>
''' Shared connection settings and Mitarbeiternr, set by DB_Connection and read by DB;
''' ApplicationPath returns the executable's folder with a trailing backslash.
''' </summary>
Module Globals
    Public ConnectionFilename As String
    Public sConnectionstring As String
    Public Mitarbeiternr As Integer


    Public Function ApplicationPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location) & "\"
    End Function

End Module
