' Stand-in for Microsoft SQL Server: databases as files, backup sets, and the server's C:\ drive.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Partial Public Class Engine

    ''' <summary>Begins each backup set in a backup file: the set's name, database, time and the database file's bytes follow.</summary>
    Private Const BACKUP_MAGIC As String = "SQL Server stand-in backup set 1"

#Region "Databases"
    Private Function DatabasePath(strName As String) As String
        Return Path.Combine(m_strDataFolder, strName & ".db")
    End Function

    ''' <summary>master first, then the others by name.</summary>
    Private Function DatabaseNames() As List(Of String)
        Return Directory.GetFiles(m_strDataFolder, "*.db").Select(Function(f) Path.GetFileNameWithoutExtension(f)).
            OrderBy(Function(n) If(n.Equals("master", StringComparison.OrdinalIgnoreCase), "", n), StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>The database's name as its file spells it, Nothing when there is none.</summary>
    Private Function FindDatabase(strName As String) As String
        If String.IsNullOrEmpty(strName) Then Return Nothing
        If File.Exists(DatabasePath(strName)) Then Return strName
        Return DatabaseNames().Find(Function(n) n.Equals(strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function FindDatabaseOrFail(strName As String) As String
        Dim strFound As String = FindDatabase(strName)
        If strFound Is Nothing Then Throw New EngineError(911, "Database '" & strName & "' does not exist. Make sure that the name is entered correctly.")
        Return strFound
    End Function

    ''' <summary>CREATE DATABASE, DROP DATABASE [IF EXISTS] and ALTER DATABASE ... SET SINGLE_USER / MULTI_USER.</summary>
    Private Sub DatabaseStatement(se As Session, stState As SessionState, s As Stmt)
        Dim blnIfExists As Boolean = s.Word(2) = "IF" AndAlso s.Word(3) = "EXISTS"
        Dim i As Integer = If(blnIfExists, 4, 2)
        Dim strName As String = s.NameAt(i)
        Dim strFound As String = FindDatabase(strName)

        Select Case s.Word(0)
            Case "CREATE"
                If strFound IsNot Nothing Then Throw New EngineError(1801, "Database '" & strName & "' already exists. Choose a different database name.")
                If strName.IndexOfAny({"/"c, "\"c, ":"c}) >= 0 Then Throw New EngineError(5105, "A file activation error occurred. The physical file name '" & strName & "' may be incorrect.")
                OpenDatabase(strName).Dispose()
                Generation(strName, 1)
            Case "DROP"
                If strFound Is Nothing Then
                    If blnIfExists Then Return
                    Throw New EngineError(3701, "Cannot drop the database '" & strName & "', because it does not exist or you do not have permission.")
                End If
                If strFound.Equals("master", StringComparison.OrdinalIgnoreCase) Then Throw New EngineError(3708, "Cannot drop the database 'master' because it is a system database.")
                ' Only the dropping session's own current database is refused here. SQL Server
                ' also refuses with 3702 while any other session is connected to the database.
                If strFound.Equals(se.Database, StringComparison.OrdinalIgnoreCase) Then Throw New EngineError(3702, "Cannot drop database """ & strFound & """ because it is currently in use.")
                Generation(strFound, 1)
                Dim scn As SqliteConnection = Nothing
                If stState.Connections.TryGetValue(strFound, scn) Then
                    scn.Dispose()
                    stState.Connections.Remove(strFound)
                End If
                File.Delete(DatabasePath(strFound))
                File.Delete(DatabasePath(strFound) & "-journal")
            ' Any SET SINGLE_USER here acts as WITH ROLLBACK IMMEDIATE, whatever termination
            ' option is written, and MULTI_USER changes nothing. Without a termination option, SQL
            ' Server waits for the other connections to end.
            Case "ALTER"
                If strFound Is Nothing Then Throw New EngineError(5011, "User does not have permission to alter database '" & strName & "', the database does not exist, or the database is not in a state that allows access checks.")
                ' ROLLBACK IMMEDIATE: other sessions lose their connection, and with it what they left open.
                If s.Find("SINGLE_USER") >= 0 Then Generation(strFound, 1)
        End Select
    End Sub
#End Region

#Region "Backup and restore"
    ''' <summary>BACKUP DATABASE [db] TO DISK = N'...' [WITH INIT | NOINIT, NAME = N'...', STATS = n]: appends a backup set.</summary>
    Private Sub Backup(s As Stmt, lstResults As List(Of StatementResult))
        Dim strDatabase As String = FindDatabaseOrFail(s.NameAt(2))
        Dim strDevice As String = s.StringAfter("DISK")
        Dim strFile As String = DriveFile(strDevice)
        If Not Directory.Exists(Path.GetDirectoryName(strFile)) Then Throw New EngineError(3201, "Cannot open backup device '" & strDevice & "'. Operating system error 3(The system cannot find the path specified.).")

        ' VACUUM INTO copies what is committed, whatever other sessions have open.
        Dim strTemp As String = Path.Combine(m_strDataFolder, Guid.NewGuid().ToString("N") & ".tmp")
        Using scn As SqliteConnection = OpenDatabase(strDatabase)
            Exec(scn, "VACUUM INTO @p0", strTemp)
        End Using
        Dim abytData As Byte() = File.ReadAllBytes(strTemp)
        File.Delete(strTemp)

        Dim blnInit As Boolean = s.Find("INIT") >= 0 OrElse s.Find("FORMAT") >= 0
        Using fsFile As New FileStream(strFile, If(blnInit, FileMode.Create, FileMode.Append)), bwFile As New BinaryWriter(fsFile)
            bwFile.Write(BACKUP_MAGIC)
            bwFile.Write(If(s.StringAfter("NAME"), ""))
            bwFile.Write(strDatabase)
            bwFile.Write(DateTime.Now.Ticks)
            bwFile.Write(abytData.Length)
            bwFile.Write(abytData)
        End Using
        Progress(s, lstResults, "BACKUP", strDatabase, abytData.Length, ReadBackupSets(strFile, strDevice).Count)
    End Sub

    ''' <summary>RESTORE DATABASE [db] FROM DISK = N'...' WITH FILE = n: replaces the database with the nth backup set.</summary>
    Private Sub Restore(s As Stmt, lstResults As List(Of StatementResult))
        Dim strName As String = s.NameAt(2)
        Dim strDevice As String = s.StringAfter("DISK")
        Dim strFile As String = DriveFile(strDevice)
        If Not File.Exists(strFile) Then Throw New EngineError(3201, "Cannot open backup device '" & strDevice & "'. Operating system error 2(The system cannot find the file specified.).")
        Dim lstSets As List(Of Byte()) = ReadBackupSets(strFile, strDevice)
        Dim intFile As Integer = s.NumberAfter("FILE", 1)
        If intFile < 1 OrElse intFile > lstSets.Count Then Throw New EngineError(4038, "Cannot find file ID " & intFile & " on device '" & strDevice & "'.")

        ' The set is written over the target without checking for WITH REPLACE, for the database
        ' the set was taken from, or for sessions using the target. SQL Server refuses such a
        ' restore when the set holds another database or the target is in use.
        Dim strTarget As String = If(FindDatabase(strName), strName)
        Dim strTemp As String = Path.Combine(m_strDataFolder, Guid.NewGuid().ToString("N") & ".tmp")
        File.WriteAllBytes(strTemp, lstSets(intFile - 1))
        File.Move(strTemp, DatabasePath(strTarget), True)
        File.Delete(DatabasePath(strTarget) & "-journal")
        Generation(strTarget, 1)
        Progress(s, lstResults, "RESTORE", strTarget, lstSets(intFile - 1).Length, intFile)
    End Sub

    Private Shared Function ReadBackupSets(strFile As String, strDevice As String) As List(Of Byte())
        Dim lstSets As New List(Of Byte())
        Using brFile As New BinaryReader(File.OpenRead(strFile))
            Try
                While brFile.BaseStream.Position < brFile.BaseStream.Length
                    If brFile.ReadString() <> BACKUP_MAGIC Then Throw New InvalidDataException()
                    brFile.ReadString()
                    brFile.ReadString()
                    brFile.ReadInt64()
                    lstSets.Add(brFile.ReadBytes(brFile.ReadInt32()))
                End While
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is FormatException
                Throw New EngineError(3241, "The media family on device '" & strDevice & "' is incorrectly formed. SQL Server cannot process this media family.")
            End Try
        End Using
        Return lstSets
    End Function

    ''' <summary>The messages a backup or restore sends: "N percent processed." each STATS percent, then the totals.</summary>
    Private Shared Sub Progress(s As Stmt, lstResults As List(Of StatementResult), strVerb As String, strDatabase As String, intBytes As Integer, intFile As Integer)
        Dim intStats As Integer = s.NumberAfter("STATS", If(s.Find("STATS") >= 0, 10, 0))
        If intStats > 0 Then
            For intPercent As Integer = intStats To 100 Step intStats
                lstResults.Add(New StatementResult With {.Info = intPercent & " percent processed."})
            Next
        End If
        ' Pages are bytes \ 8192, at least one. The time is fixed at 0.010 seconds and the rate is
        ' bytes / 10485.76, that is MB per 0.01 s. SQL Server instead reports measured figures and
        ' adds a line for the log file. For example, 1,048,576 bytes gives 128 pages and 100.000
        ' MB/sec.
        Dim intPages As Integer = Math.Max(1, intBytes \ 8192)
        lstResults.Add(New StatementResult With {.Info = "Processed " & intPages & " pages for database '" & strDatabase & "', file '" & strDatabase & "' on file " & intFile & "."})
        lstResults.Add(New StatementResult With {.Info = strVerb & " DATABASE successfully processed " & intPages & " pages in 0.010 seconds (" & (intBytes / 10485.76).ToString("0.000", s_ciInvariant) & " MB/sec)."})
    End Sub
#End Region

#Region "Drive"
    ''' <summary>A path on the server's C:\ drive as a path under the drive folder; either separator, doubled or not.</summary>
    Private Function DriveFile(strPath As String) As String
        Return Path.Combine({m_strDriveFolder}.Concat(DriveParts(strPath)).ToArray())
    End Function

    Private Shared Function DriveParts(strPath As String) As String()
        Return Regex.Replace(If(strPath, ""), "^[A-Za-z]:", "").Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(p) p <> "." AndAlso p <> "..").ToArray()
    End Function

    ''' <summary>The drive listing script's answer: the one drive C:\ with the free space where the drive folder lies.</summary>
    Private Function GetDrives() As StatementResult
        Dim lngFree As Long = 0
        Try
            lngFree = DriveInfo.GetDrives().Where(Function(d) m_strDriveFolder.StartsWith(d.RootDirectory.FullName)).
                OrderByDescending(Function(d) d.RootDirectory.FullName.Length).First().AvailableFreeSpace
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidOperationException
        End Try
        Return Result(New List(Of Object()) From {New Object() {"C:\", Math.Min(Integer.MaxValue, lngFree \ 1048576)}}, Col("Name", "nvarchar", 128, False), Col("FreeMB", "int", 0, False))
    End Function

    ''' <summary>The directory listing script's answer for @Path: folders, then files, each by name.</summary>
    Private Function GetDirectory(strPath As String) As StatementResult
        Dim strFolder As String = DriveFile(strPath)
        Dim strPrefix As String = "C:\" & String.Concat(DriveParts(strPath).Select(Function(p) p & "\"))
        Dim lstRows As New List(Of Object())
        If Directory.Exists(strFolder) Then
            For Each strName As String In Directory.GetDirectories(strFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase)
                lstRows.Add({strName, False, strPrefix & strName})
            Next
            For Each strName As String In Directory.GetFiles(strFolder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase)
                lstRows.Add({strName, True, strPrefix & strName})
            Next
        End If
        Return Result(lstRows, Col("Name", "nvarchar", 255, False), Col("IsFile", "bit"), Col("FullName", "nvarchar", 300, False))
    End Function
#End Region

End Class
