''' <summary>
''' Loads sConnectionstring from a file in the executable's folder and sets Mitarbeiternr.
''' </summary>
Public Class DB_Connection

    Public Sub New(Filename As String, Mitarbeiter As Integer)
        ConnectionFilename = Filename
        sConnectionstring = IO.File.ReadAllText(ApplicationPath() & ConnectionFilename)
        Mitarbeiternr = Mitarbeiter
    End Sub

End Class
