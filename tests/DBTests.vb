Imports System.Data.SqlClient
Imports System.Windows.Forms

' Runs against stubs/start.sh; each test starts as the host does, with New DB_Connection.
Public Class DBTests
    ''' <summary>
    ''' Text of the last message box that CloseBox closed; it stays Nothing if no box was open when
    ''' the timer fired.
    ''' </summary>
    Private shown As String

    Shared Sub New()
        ' Starts Mono's timer thread early: started by the runner as the process ends, it aborts Mono.
        Threading.Tasks.Task.Delay(1).Wait()
    End Sub

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test reloads Dokwert.con and clerk 7 into
    ''' the shared settings, undoing the connection string that the error test replaces.
    ''' </summary>
    Public Sub New()
        Dim connection As New DB_Connection("Dokwert.con", 7)
    End Sub

    Private Function Query(sql As String, ParamArray values() As Object) As Object
        Using conn As New SqlConnection(sConnectionstring), comm As New SqlCommand(sql, conn)
            For i = 0 To values.Length - 1
                comm.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return comm.ExecuteScalar()
        End Using
    End Function

    Private Function Column(db As DB, name As String) As String()
        ' Reads one column of the Dokumente table that the last DB call filled, in row order; CStr
        ' throws on DBNull.
        Return db.dsDaten.Tables("Dokumente").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(name))).ToArray()
    End Function

    ' Calls the plug-in, closing the message box that it shows; its text goes to shown.
    Private Function Closing(plugin As Func(Of Boolean)) As Boolean
        ' A Forms timer ticks only while a message loop runs, which the modal box supplies, and
        ' 200 ms gives the box time to open.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, AddressOf CloseBox
        timer.Start()
        Closing = plugin()
        timer.Dispose()
    End Function

    Private Sub CloseBox()
        ' Ticks can come before the box opens or after it closes.
        If Application.OpenForms.Count = 0 Then Return
        Dim box As Form = Application.OpenForms(0)
        ' If the box type has no msgbox_text field, GetField returns Nothing and GetValue throws.
        shown = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
        box.Close()
    End Sub

    <Fact>
    Public Sub ConnectReadsTheConnectionFileBesideTheHost()
        Assert.Equal(IO.File.ReadAllText(AppContext.BaseDirectory & "Dokwert.con"), sConnectionstring)
        Assert.Equal(7, Mitarbeiternr)
    End Sub

    <Fact>
    Public Sub FindDocumentsFiltersByPartnerAndMissingValueAndShowsErrors()
        ' F2 gets a value, so it drops out when the last argument is 1.
        Query("INSERT INTO dokument VALUES ('F1', 'P1', NOW()), ('F2', 'P1', NOW()), ('F3', 'P2', NOW())")
        Query("INSERT INTO dokumentinfo (Dokumentid, Feldwert) VALUES ('F2', 'alt')")
        Dim db As New DB
        Assert.True(db.Get_Dokumente("P1", "", "", 0))
        Assert.Equal({"F1", "F2"}, Column(db, "Dokumentid"))
        Assert.True(db.Get_Dokumente("P1", "", "", 1))
        Assert.Equal({"F1"}, Column(db, "Dokumentid"))
        ' Port 1 with a one-second timeout makes the call fail fast, so the plug-in shows its
        ' error box and returns False.
        sConnectionstring = "Data Source=127.0.0.1,1;User ID=x;Password=y;Connect Timeout=1"
        Assert.False(Closing(Function() db.Get_Dokumente("P1", "", "", 0)))
        Assert.NotEmpty(shown)
    End Sub

    <Fact>
    Public Sub CorrectValueInsertsUpdatesAndRefusesWhenMoreThanOneRecordWouldChange()
        Query("INSERT INTO dokument VALUES ('U1', 'P3', NOW()), ('U2', 'P3', NOW())")
        Dim db As New DB
        db.Get_Dokumente("P3", "", "", 0)
        ' Mode 0 inserts a row under clerk 7, and its number must reach the first loaded row.
        Assert.True(db.UpdateData("U1", "neu", 0, 0))
        Dim nr = Query("SELECT dokumentinfonr FROM dokumentinfo WHERE Feldwert = @p0 AND Mitarbeiternr = @p1", "neu", 7)
        Assert.Equal(nr, db.dsDaten.Tables("Dokumente").Rows(0)("dokumentinfonr"))
        Assert.True(db.UpdateData("U1", "korrigiert", 1, nr))
        Assert.Equal("korrigiert", Query("SELECT Feldwert FROM dokumentinfo WHERE dokumentinfonr = @p0", nr))
        ' With two rows for U2, the update must refuse, show the message and write nothing.
        Query("INSERT INTO dokumentinfo (Dokumentid, Feldwert) VALUES ('U2', 'eins'), ('U2', 'zwei')")
        Assert.False(Closing(Function() db.UpdateData("U2", "drei", 1, 0)))
        Assert.Contains("mehr als ein", shown)
        Assert.Null(Query("SELECT Feldwert FROM dokumentinfo WHERE Feldwert = @p0", "drei"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheStoredBytesAndNoFileForAnUnknownId()
        ' S2 holds 5000 bytes so that writing it to /dev/full fails; the umlauts check that the
        ' stored text comes back as UTF-8 bytes.
        Query("INSERT INTO doks VALUES ('S1', 'Inhalt äöü'), ('S2', REPEAT('x', 5000))")
        Dim file = IO.Path.GetTempPath() & "dokwert.bin"
        IO.File.Delete(file)
        Dim id = Query("SELECT CONNECTION_ID()")
        Assert.False(New DB().Get_From_DB("S9", file))
        ' Query must get the same server connection after the failed lookup of S9 as before it.
        Assert.Equal(id, Query("SELECT CONNECTION_ID()"))
        Assert.False(IO.File.Exists(file))
        Assert.False(New DB().Get_From_DB("S2", "/dev/full"))
        ' Opening /dev/full succeeds, so the failure above came from writing.
        IO.File.OpenWrite("/dev/full").Close()
        Assert.True(New DB().Get_From_DB("S1", file))
        Assert.Equal(Text.Encoding.UTF8.GetBytes("Inhalt äöü"), IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub MailViewListsTheNewestFirst()
        ' The older row goes in first, so the expected order cannot come from insertion order.
        Query("INSERT INTO covid_mail (Empfaenger, erstelltam) VALUES ('alt', '2026-01-01'), ('neu', NOW())")
        Dim db As New DB
        db.gaga()
        Assert.Equal({"neu", "alt"}, Column(db, "Empfaenger"))
    End Sub
End Class
