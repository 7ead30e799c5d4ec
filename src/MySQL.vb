' Loads transaction records from XML files in a folder into a MySQL `transactions` table, and
' reports progress through the main form's log and status LED. MySQLconnect opens the shared
' connection `conn` from the form's text boxes. CreateTable prepares the table and a unique key on
' TransSeqNum. ScanAllFile hands each pending file to CheckFileRecord, which calls FileRecord to
' parse and insert it, then deletes, renames or keeps the file depending on the result. All
' methods share `conn`, and `cmd` and `sql` are module-wide too, so each call replaces the
' previous command.
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Xml
Imports System.Text

Module MySQL

#Region "MySQL host class"

#Region "Dimension"

    ''' <summary>
    ''' Holds the text of the last connect failure, so that repeated retries against an unreachable
    ''' server log the same error only once.
    ''' </summary>
    Private ErrorsNoRepeat As String
    Private ConnectionString As String = Nothing
    Private reader As MySqlDataReader = Nothing
    Public conn As MySqlConnection = Nothing
    Private cmd As MySqlCommand = Nothing
    Private sql As String = Nothing

#End Region

#Region "Connect and Disconnect"

    Public Sub MySQLconnect()

        Dim database As String = FrmMain.TextDatabase.Text
        Dim server As String = FrmMain.TextMySQLServer.Text
        Dim username As String = FrmMain.TextDbUser.Text
        Dim password As String = FrmMain.TextDbPassword.Text
        Dim CharSet = "utf8"

        ' Any previous connection is closed before a new one replaces it in `conn`.
        If conn IsNot Nothing Then conn.Close()
        conn = New MySqlConnection(ConnectionString)
        ConnectionString = String.Format("server={0}; user id={1}; password={2}; database={3}; CharSet={4}; pooling=false;", server, username, password, database, CharSet)
        ' The connection string is assigned after construction, so Open uses the settings just
        ' read from the form. Pooling is off, so closing really drops the server link.
        conn.ConnectionString = ConnectionString

        Try
            conn.Open()

            If conn.State = ConnectionState.Open Then
                FrmMain.LedMySQLServer.Image = My.Resources.ledCornerGreen
                FrmMain.WriteLongMessage("MySQL", "Database Connected")
            End If

        Catch ex As Exception
            FrmMain.LedMySQLServer.Image = My.Resources.ledCornerRed
            ' Failures are deduplicated on the inner exception text when there is one, but the
            ' full outer exception is what gets logged.
            Dim errorText As String = If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ex.ToString)
            If ErrorsNoRepeat <> errorText Then
                FrmMain.WriteLongMessage("MySQL", ex.ToString)
            End If
            ErrorsNoRepeat = errorText
            Exit Sub
        End Try

    End Sub

    Public Sub MySQLClose()
        Try


            ' Throws if MySQLconnect was never called, because `conn` is still Nothing; the orange
            ' LED then marks that close attempt as failed.
            conn.Close()
            FrmMain.LedMySQLServer.Image = My.Resources.ledCornerRed
            FrmMain.WriteLongMessage("MySQL", "Server Disonnected")


        Catch ex As Exception
            FrmMain.LedMySQLServer.Image = My.Resources.ledCornerOrange
            FrmMain.WriteLongMessage("MySQL", ex.Message)
            Exit Sub
        End Try
    End Sub
    Public Sub CheckConnection()
        If FrmMain.CheckMySQL.Checked Then
            ' Runs only while MySQL recording is enabled. A connection that still reports Open but
            ' fails Ping is closed, so later State checks see it as down.
            If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open AndAlso conn.Ping = False Then
                FrmMain.WriteLongMessage("MySQL", "Connection with server is lost...")
                FrmMain.LedMySQLServer.Image = My.Resources.ledCornerRed
                conn.Close()
            End If
        End If
    End Sub

#End Region

#Region "Create Table if not exists"

    Public Sub CreateTable()
        ' There are 18 columns, in the order that FileRecord's positional insert of @p0..@p17
        ' relies on.
        sql = "create table transactions(TransSeqNum int,GradeID int,Product varchar(20),VolumeLt Decimal(10,2),MoneyEu Decimal(10,2),MoneyEuClean Decimal(10,2),MoneyEuVat Decimal(10,2),VatPerc Decimal(10,2),FpID int,NozzleID int,FinTime Datetime,Price Decimal(10,3),PriceClean Decimal(10,3),Tank int,VatNumber varchar(20),LicensePlate varchar(20),Tagnumber int,Code varchar(20))"
        cmd = New MySqlCommand(sql, conn)
        ' State is tested as a Boolean: Closed is 0 and so is False, and any other state lets the
        ' statements run.
        If conn.State() Then

#Region "Create tables"
            Try
                ' There is no IF NOT EXISTS, so an existing table raises a MySqlException that is
                ' only logged, and the index step is left out: the table has its index already.
                cmd.ExecuteNonQuery()


                FrmMain.WriteLongMessage("MySQL", "Table Successfully Created")
            Catch ex As MySqlException

                FrmMain.WriteLongMessage("MySQL", ex.Message)
                Exit Sub
            End Try
#End Region

#Region "Add unique index on transactions table"

            ' This unique key is what makes a second insert of the same TransSeqNum fail with
            ' "Duplicate entry", which FileRecord reports as "Duplicate". Failure here is ignored.
            sql = "ALTER TABLE transactions ADD UNIQUE(TransSeqNum)"
            cmd = New MySqlCommand(sql, conn)
            If conn.State() Then
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception

                    Exit Sub
                End Try
            End If
#End Region

        End If
    End Sub

#End Region

#Region "Insert records in tables"

    Public Function InsertDBRecord() As Boolean
        Return False
    End Function

#End Region

#Region "Scan all file and record to MySQL server"

    Public Sub ScanAllFile()

        If conn Is Nothing Then Exit Sub ' no connection opened yet
        If Directory.Exists(Publics.Folder_transactions) Then
            ' Returns when the connection is Closed, so a dropped link ends the scan before any
            ' file is touched.
            If conn.State() = False Then Exit Sub

            Dim files = Directory.GetFiles(Publics.Folder_transactions, "*.xml")
            ' The progress window is shown only for more than 10 files. For example, with 25 files
            ' the bar runs from 1 to 25 and moves one step per processed file.
            If files.Length > 10 Then
                FrmProgress.ProgressBar.Minimum = 1
                FrmProgress.ProgressBar.Maximum = files.Length
                FrmProgress.ProgressBar.Value = 1
                FrmProgress.ProgressBar.Step = 1
                FrmProgress.Show()
                FrmProgress.Text = "MySQL: Scaning all existing files.."
            End If
            For Each File In files
                ' Files already marked by CheckFileRecord are skipped so they are not sent again
                ' on each scan. Skipped files do not advance the bar.
                If File.Contains("Error_") OrElse File.Contains("Duplicate_") Then
                    Continue For
                End If
                CheckFileRecord(File)
                FrmProgress.ProgressBar.PerformStep()
            Next

            FrmProgress.Close()
        End If
        ' The pending-scan flag is cleared only if the connection is still open at the end, so a
        ' scan cut short by a lost link is repeated.
        If conn.State = ConnectionState.Open Then
            FrmMain.MySQLNeedsScan = False
        End If

    End Sub

    Public Sub CheckFileRecord(File)

        Dim Finfo As New FileInfo(File)

        If FrmMain.CheckMySQL.Checked Then
            '             -----------Check if MySQL server is working------------

            If conn.State <> ConnectionState.Open Then
                ' A closed connection clears MySQLFirstScan and leaves the file in place for a
                ' later scan.
                FrmMain.MySQLFirstScan = False
                Exit Sub
            End If

            '             -----------Record File data to MySQL server------------

            Select Case FileRecord(File)

                Case "Duplicate"
                    ' RenameFile keeps the file in its folder and only adds the prefix, which
                    ' ScanAllFile then skips.
                    My.Computer.FileSystem.RenameFile(File, "Duplicate_" + Finfo.Name)
                    Exit Sub

                Case "Error"
                    My.Computer.FileSystem.RenameFile(File, "Error_" + Finfo.Name)
                    FrmMain.WriteLongMessage("MySQL", "Find error in file " + Finfo.Name)
                    Exit Sub

                Case "OK"
                    My.Computer.FileSystem.DeleteFile(File)

                ' "Server_Error" ends up here, and the file stays unchanged so the next scan
                ' retries it.
                Case Else
                    Exit Sub

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Returns "OK", "Duplicate", "Error" (unreadable or incomplete file) or "Server_Error" (not
    ''' connected, the insert failed, or the file can't be opened now).
    ''' </summary>
    Public Function FileRecord(ByRef File As String) As String

        '             -----------Create a Data from File------------
        Dim reader As XmlReader
        Try
            ' An IOException counts as a server-side condition rather than a bad file, so the file
            ' is kept for retry instead of being marked Error_.
            reader = XmlReader.Create(File, New XmlReaderSettings())
        Catch ex As IOException ' still held by its writer, or gone since the folder was listed
            FrmMain.WriteLongMessage("MySQL", ex.Message)
            Return "Server_Error"
        End Try
        Dim values As String() = Nothing
        Try
            Dim dataSet As New DataSet
            dataSet.ReadXml(reader)
            reader.Close()
            Dim dataView As DataView = New DataView(dataSet.Tables(0))

            '            ----------- Check Mandatory Values------------
            Dim TransSeqNum = dataView(0).Item("TransSeqNum").ToString
            ' Only the first row of the first table is used. A missing column or an empty table
            ' throws here and turns the result into "Error".
            Dim Product = UTF8(dataView(0).Item("Product"))

            '            ----------- Create SQL code------------
            If dataSet.Tables(0).Columns.Count = 16 Then
                ' A 16-column file has no TagNumber or Code, so the last two values are Nothing.
                ' Any other column count reads all 18 fields by name.
                values = New String() {dataView(0).Item("TransSeqNum").ToString, dataView(0).Item("GradeID").ToString, UTF8(dataView(0).Item("Product")), dataView(0).Item("VolumeLt").ToString, dataView(0).Item("MoneyEu").ToString, dataView(0).Item("MoneyEuClean").ToString, dataView(0).Item("MoneyEuVat").ToString, dataView(0).Item("VatPerc").ToString, dataView(0).Item("FpID").ToString, dataView(0).Item("NozzleID").ToString, dataView(0).Item("FinTime").ToString, dataView(0).Item("Price").ToString, dataView(0).Item("PriceClean").ToString, dataView(0).Item("Tank").ToString, UTF8(dataView(0).Item("VatNumber")), UTF8(dataView(0).Item("LicensePlate")), Nothing, Nothing}
            Else
                values = New String() {dataView(0).Item("TransSeqNum").ToString, dataView(0).Item("GradeID").ToString, UTF8(dataView(0).Item("Product")), dataView(0).Item("VolumeLt").ToString, dataView(0).Item("MoneyEu").ToString, dataView(0).Item("MoneyEuClean").ToString,
dataView(0).Item("MoneyEuVat").ToString, dataView(0).Item("VatPerc").ToString, dataView(0).Item("FpID").ToString, dataView(0).Item("NozzleID").ToString, dataView(0).Item("FinTime").ToString, dataView(0).Item("Price").ToString, dataView(0).Item("PriceClean").ToString, dataView(0).Item("Tank").ToString, UTF8(dataView(0).Item("VatNumber")), UTF8(dataView(0).Item("LicensePlate")), UTF8(dataView(0).Item("TagNumber")), UTF8(dataView(0).Item("Code"))}
            End If
            sql = "insert into transactions values(@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17)"


        Catch ex As Exception
            FrmMain.WriteLongMessage("MySQL", ex.Message)
            reader.Close()
            Return "Error"
        End Try

        '     -----------Check if server online------------

        Try
            If conn.State = ConnectionState.Open Then
                cmd = New MySqlCommand(sql, conn)
                ' Parameters are numbered from 0, so value i binds to @p{i}. For example,
                ' values(16) (TagNumber) goes to @p16.
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            Else
                Return "Server_Error"
            End If
        Catch ex As MySqlException
            ' The duplicate case is detected from the server's message text rather than an error
            ' number.
            If ex.Message.Contains("Duplicate entry") Then Return "Duplicate"
            FrmMain.WriteLongMessage("MySQL", "Recording File: " + ex.Message)
            Return "Server_Error"
        End Try

        Return "OK"

    End Function

#End Region

#Region "Convert Greek Letters to UTF8"

    Public Function UTF8(str As String) As String
        ' Encodes the text to UTF-8 bytes and decodes them back. GetBytes writes no byte-order
        ' mark, so valid text comes back unchanged, and unpaired surrogates become U+FFFD.
        Dim utf8FromUnicode As New UTF8Encoding(True)
        Dim b = utf8FromUnicode.GetBytes(str)
        Return utf8FromUnicode.GetString(b)
    End Function

#End Region

#End Region


End Module
