' Plays the host: Example.exe connection-file clerk partner
Module Program
    Sub Main(args As String())
        ' Fills the shared connection string and clerk number that DB reads; a non-numeric clerk
        ' makes CInt throw.
        Dim connection As New DB_Connection(args(0), CInt(args(1)))
        Dim db As New DB
        db.Get_Dokumente(args(2), "", "", 0)
        For Each row As DataRow In db.dsDaten.Tables("Dokumente").Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
    End Sub
End Module
