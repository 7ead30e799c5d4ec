Imports MySql.Data.MySqlClient

'The console's transaction XML files archived into MySQL.
<Collection("App")>
Public Class MySqlTests
    Inherits AppTestBase
    Implements IDisposable
    ''' <summary>
    ''' The folder and label are saved when the test starts, so Dispose can restore them.
    ''' </summary>
    Private ReadOnly Old As String = App.Run(Function() Folder_transactions)
    Private ReadOnly OldLabel As String = App.Run(Function() m.LabelXMLPath.Text)
    ''' <summary>
    ''' A new folder with a unique name under Personal/xml for each test instance.
    ''' </summary>
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "xml", Guid.NewGuid.ToString("N"))).FullName

    Private Shared Function Sql(Text As String) As Object
        ' A connection of the test's own, with pooling off, so each call opens and closes it;
        ' returns the first column of the first row.
        Using c As New MySqlConnection("server=localhost;user id=rfid;password=rfid;database=rfid_test;pooling=false")
            c.Open()
            Return New MySqlCommand(Text, c).ExecuteScalar
        End Using
    End Function

    'A transaction file: 16 columns, or 18 with TagNumber and Code.
    Private Function Put(Name As String, Seq As Integer, Optional Tag As Boolean = False, Optional Change As Func(Of String, String) = Nothing) As String
        ' The Greek product and plate text checks that non-ASCII text reaches MySQL unchanged.
        Dim x = "<Transactions><Transaction><TransSeqNum>" & Seq & "</TransSeqNum><GradeID>2</GradeID><Product>Αμόλυβδη 95</Product><VolumeLt>20.50</VolumeLt>" &
            "<MoneyEu>35.87</MoneyEu><MoneyEuClean>28.93</MoneyEuClean><MoneyEuVat>6.94</MoneyEuVat><VatPerc>24.00</VatPerc><FpID>3</FpID><NozzleID>1</NozzleID>" &
            "<FinTime>2024-05-06T10:20:30</FinTime><Price>1.749</Price><PriceClean>1.411</PriceClean><Tank>4</Tank><VatNumber>123456789</VatNumber>" &
            "<LicensePlate>ΙΚΑ1234</LicensePlate>" & If(Tag, "<TagNumber>77</TagNumber><Code>K5</Code>", "") & "</Transaction></Transactions>"
        Dim f = Path.Combine(Dir, Name)
        ' Change edits the text before it is written, for example cutting it to 60 characters or
        ' dropping Product.
        File.WriteAllText(f, If(Change Is Nothing, x, Change(x)))
        Return f
    End Function

    Private Function Count(Text As String) As Integer
        ' Counts matching lines across the whole log, so callers compare against a count taken
        ' earlier.
        Return App.Run(Function() m.ListBox1.Items.Cast(Of String).Count(Function(l) l.Contains(Text)))
    End Function

    Private Function Led() As Color
        Return App.Run(Function() AppFixture.LedColor(m.LedMySQLServer.Image))
    End Function

    'Ticks CheckMySQL, with a new empty table.
    Private Sub Connect()
        ' The table is dropped, so ticking must create it again; the first test checks that it
        ' starts with 0 rows.
        Sql("drop table if exists transactions")
        App.Run(Sub()
                    m.TextDatabase.Text = "rfid_test"
                    m.TextDbUser.Text = "rfid"
                    m.TextDbPassword.Text = "rfid"
                    m.CheckMySQL.Checked = True
                End Sub)
    End Sub

    <Fact>
    Public Sub TickConnectsAndCreatesTableWrongPasswordRedLoggedOnceCloseDisconnects()
        ' Counted before connecting, because the log may already hold this line from other tests.
        Dim connected = Count("Database Connected")
        Connect()
        Assert.Equal(AppFixture.Green, Led)
        Assert.Equal(connected + 1, Count("Database Connected"))
        Assert.Equal(0L, Sql("select count(*) from transactions"))
        App.Run(Sub() m.TextDbPassword.Text = "wrong")
        App.Click(m.ButMySQLOpen)
        ' Two clicks with the wrong password must still log "Access denied" only once.
        App.Click(m.ButMySQLOpen)
        Assert.Equal(AppFixture.Red, Led)
        Assert.Equal(1, Count("Access denied"))
        App.Run(Sub() m.TextDbPassword.Text = "rfid")
        App.Click(m.ButMySQLOpen)
        Assert.Equal(AppFixture.Green, Led)
        App.Click(m.ButtMySQLClose)
        Assert.Equal(AppFixture.Red, Led)
        ' Closing must close the module's shared connection, not only turn the LED red.
        Assert.Equal(ConnectionState.Closed, RFID_terminal.MySQL.conn.State)
    End Sub

    'Selects Dir in BtnXMLFolder's dialog, as a click in its tree does, then OK.
    Private Sub PickDir(Dialog As Form)
        Try
            ' Declared As Object, so SelectedPath is resolved at run time on the dialog's actual
            ' tree control.
            Dim tree As Object = Dialog.Controls.OfType(Of TreeView).First
            tree.SelectedPath = Dir
        Finally
            ' OK is clicked even if selecting fails, so the dialog always closes.
            Dialog.AcceptButton.PerformClick()
        End Try
    End Sub

    <Fact>
    Public Sub ScanRecordsAndDeletesMarksRepeatAndBrokenFilesShowsProgress()
        For s = 1 To 10
            ' Creates T1 to T10; only the even numbers get TagNumber and Code, giving five tagged
            ' rows and five untagged ones.
            Put("T" & s & ".xml", s, s Mod 2 = 0)
        Next
        ' Repeats sequence 5, so the file should be renamed with "Duplicate_" in front.
        Put("T5a.xml", 5)
        ' Cut to 60 characters, the XML is broken, so the file should be renamed with "Error_" in
        ' front.
        Put("broken.xml", 11, Change:=Function(x) x.Remove(60))
        Put("T12.xml", 12, Change:=Function(x) x.Replace("<Product>Αμόλυβδη 95</Product>", ""))
        ' A symlink to a missing target, so the folder lists gone.xml but it cannot be read.
        Process.Start("ln", "-s none " & Path.Combine(Dir, "gone.xml")).WaitForExit() 'listed, but no file there
        Connect()
        Dim shown = 0
        App.Run(Sub()
                    Dim p = RFID_terminal.My.MyProject.Forms.FrmProgress
                    ' Records the progress bar's maximum when the progress form is shown.
                    AddHandler p.VisibleChanged, Sub() If p.Visible Then shown = p.ProgressBar.Maximum
                    Folder_transactions = Dir
                End Sub)
        App.Click(m.Button1)
        ' 14 is T1 to T10, plus T5a, broken, T12 and gone.xml.
        Assert.Equal(14, shown)
        Assert.Equal(10L, Sql("select count(*) from transactions"))
        ' The untagged rows are the odd sequences 1, 3, 5, 7 and 9.
        Assert.Equal(5L, Sql("select count(*) from transactions where Tagnumber is null"))
        ' Sequence 2 is tagged, so all 18 columns are filled; the T in FinTime comes back as a
        ' space.
        Assert.Equal("2|2|Αμόλυβδη 95|20.50|35.87|28.93|6.94|24.00|3|1|2024-05-06 10:20:30|1.749|1.411|4|123456789|ΙΚΑ1234|77|K5",
                     Sql("select concat_ws('|',TransSeqNum,GradeID,Product,VolumeLt,MoneyEu,MoneyEuClean,MoneyEuVat,VatPerc,FpID,NozzleID,FinTime," &
                         "Price,PriceClean,Tank,VatNumber,LicensePlate,Tagnumber,Code) from transactions where TransSeqNum=2"))
        ' Recorded files are deleted; ordinal sorting puts "Duplicate_" before "Error_", and both
        ' before the lowercase "gone.xml".
        Dim left = Directory.GetFiles(Dir).Select(Function(n) Path.GetFileName(n)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray
        Assert.StartsWith("Duplicate_T5", left(0))
        ' gone.xml is left as it is and not renamed.
        Assert.Equal({"Error_T12.xml", "Error_broken.xml", "gone.xml"}, left.Skip(1))
    End Sub

    <Fact>
    Public Sub XmlFolderIsChosenAndStoredAndAFileDroppedThereWhileConnectedIsRecordedAtOnce()
        Connect()
        ' With the timer stopped, only the folder watcher can record T21.
        App.Run(Sub() m.TimerMySql.Stop())
        App.ClickAndAnswer(m.BtnXMLFolder, AddressOf PickDir)
        Assert.Equal(Dir, App.Run(Function() Folder_transactions))
        ' The chosen folder is stored in the StartUp settings, where Dispose later restores the
        ' old one.
        Assert.Equal(Dir, GetSetting("RFID_Terminal", "StartUp", "Folder_XML", ""))
        Assert.Equal("Folder Path: " & Dir, App.Run(Function() m.LabelXMLPath.Text))
        Dim f = Put("T21.xml", 21)
        Assert.True(AppFixture.Eventually(Function() Not File.Exists(f), 5))
        Assert.Equal(1L, Sql("select count(*) from transactions where TransSeqNum=21"))
        Dim errors = Count("Find error in file")
        Put("T21a.xml", 21)
        Put("bad.xml", 22, Change:=Function(x) x.Remove(60))
        Thread.Sleep(3000) 'a name the program gave is not recorded again
        Assert.Equal({"Duplicate_T21a.xml", "Error_bad.xml"}, Directory.GetFiles(Dir).Select(Function(n) Path.GetFileName(n)).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' bad.xml's error is logged exactly once.
        Assert.Equal(errors + 1, Count("Find error in file"))
    End Sub

    <Fact>
    Public Sub ScanFolderBeforeAnyConnectionScansNothing()
        Dim f = Put("T41.xml", 41), old = RFID_terminal.MySQL.conn
        App.Run(Sub()
                    ' With no connection object at all, scanning should do nothing and leave the
                    ' file in place.
                    RFID_terminal.MySQL.conn = Nothing
                    Folder_transactions = Dir
                End Sub)
        App.Click(m.Button1)
        Assert.True(App.Run(Function() m.Visible) AndAlso File.Exists(f))
        App.Run(Sub() RFID_terminal.MySQL.conn = old)
    End Sub

    <Fact>
    Public Sub TimerOpensLostConnectionAgainAndScans()
        Connect()
        Dim connected = Count("Database Connected")
        App.Run(Sub() Folder_transactions = Dir)
        ' Kills the application's server thread from a separate connection, which drops the
        ' application's connection.
        Sql("kill " & RFID_terminal.MySQL.conn.ServerThread)
        Dim f = Put("T31.xml", 31)
        ' A short interval makes the timer notice the lost connection quickly; Dispose puts 10000
        ' back.
        App.Run(Sub() m.TimerMySql.Interval = 300)
        Assert.True(App.Logged("Connection with server is lost"))
        Assert.True(App.WaitFor(Function() Count("Database Connected") > connected))
        Assert.True(AppFixture.Eventually(Function() Not File.Exists(f), 5))
        Assert.Equal(1L, Sql("select count(*) from transactions where TransSeqNum=31"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Run(Sub()
                    m.CheckMySQL.Checked = False
                    m.TimerMySql.Interval = 10000
                    Folder_transactions = Old
                    m.LabelXMLPath.Text = OldLabel
                    ' Stops the watcher when the saved folder no longer exists.
                    If Not Directory.Exists(Old) Then m.FileSystemWatcher1.EnableRaisingEvents = False
                End Sub)
        ' Puts the stored folder setting back as it was.
        SaveSetting("RFID_Terminal", "StartUp", "Folder_XML", Old)
    End Sub
End Class
