' Runs SQL Server backup and restore commands over one connection opened in the constructor, and
' lets a caller list the server's drives and folders and copy a server-side file to a local path
' over that same connection. Each method builds T-SQL and runs it on the shared connection, and
' where rows come back it maps each row into a small nested result class. Server info messages
' raised while any command runs, such as the STATS progress lines, are forwarded through the
' BackupProgress event. The connection stays open until Dispose is called.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO

Public Class SqlBackup
    Implements IDisposable

#Region " Declarations "
    ''' <summary>
    ''' One drive row from GetDrives: the drive path as the query returns it and its free space in
    ''' megabytes.
    ''' </summary>
    Public Class SqlDrive
        ' Properties
        Public ReadOnly Property Name() As String

        Public ReadOnly Property FreeMb() As Integer

        ' Constructor
        Public Sub New(strName As String, intFreeMb As Integer)
            Name = strName
            FreeMb = intFreeMb
        End Sub
    End Class
    ''' <summary>
    ''' One row from GetDirectory; IsFile is false for folders, and FullName is the path built by
    ''' the server-side query.
    ''' </summary>
    Public Class SqlDirectoryEntry
        ' Properties
        Public ReadOnly Property Name() As String

        Public ReadOnly Property IsFile() As Boolean

        Public ReadOnly Property FullName() As String

        ' Constructor
        Public Sub New(strName As String, blnIsFile As Boolean, strFullName As String)
            Name = strName
            IsFile = blnIsFile
            FullName = strFullName
        End Sub
    End Class
    ''' <summary>
    ''' Payload of BackupProgress carrying the text of one server message.
    ''' </summary>
    Public Class BackupProgressEventArgs
        Inherits EventArgs

        ' Properties
        Public ReadOnly Property Message() As String

        Public ReadOnly Property Percentage() As Integer

        ' Constructor
        Public Sub New(strMessage As String, intPercentage As Integer)
            Message = strMessage
            Percentage = intPercentage
        End Sub
    End Class

    ''' <summary>
    ''' Read-only, forward-only Stream view over one binary column of the current reader row, so a
    ''' large value can be copied in chunks with CopyTo instead of being loaded whole. It depends on
    ''' a reader opened with SequentialAccess, as in CopyRemoteFile, and reads only ever move
    ''' forward.
    ''' </summary>
    Private Class SqlFieldStream
        Inherits Stream

        ' Variables
        Private m_drReader As SqlDataReader
        Private m_intColIndex As Integer
        ''' <summary>
        ''' Byte offset into the field for the next read; it only grows, which matches the
        ''' forward-only reads that sequential access allows.
        ''' </summary>
        Private m_lngPosition As Long

        ' Constructor
        Public Sub New(drReader As SqlDataReader, intColIndex As Integer)
            m_drReader = drReader
            m_intColIndex = intColIndex
        End Sub

        ' Properties
        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length() As Long
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Return m_lngPosition
            End Get
            Set(value As Long)
                Throw New NotImplementedException()
            End Set
        End Property

        ' Methods
        Public Overrides Sub Flush()
            Throw New NotImplementedException()
        End Sub

        Public Overrides Sub SetLength(value As Long)
            Throw New NotImplementedException()
        End Sub

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotImplementedException()
        End Function

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            ' GetBytes copies up to count bytes starting at the tracked field offset and returns 0
            ' at the end of the field, which is what ends CopyTo. For example, a 200,000-byte
            ' value read with CopyTo's 81,920-byte buffer comes back as 81,920, 81,920, 36,160 and
            ' then 0.
            Dim lngRead As Long = m_drReader.GetBytes(m_intColIndex, m_lngPosition, buffer, offset, count)
            m_lngPosition += lngRead
            ' The narrowing cannot overflow, because GetBytes returns at most count bytes.
            Return CInt(lngRead)
        End Function
    End Class

    Public Event BackupProgress(sender As Object, e As BackupProgressEventArgs)

    ''' <summary>
    ''' WithEvents lets the InfoMessage handler below attach through its Handles clause.
    ''' </summary>
    Private WithEvents m_scConnection As SqlConnection
    Private m_strConnectionString As String

    Private m_blnDisposed As Boolean
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The connection opens here, so a bad connection string or an unreachable server fails in the
    ''' constructor. From then on the object owns the open connection until Dispose.
    ''' </summary>
    Public Sub New(strConnectionString As String)
        m_strConnectionString = strConnectionString
        m_scConnection = New SqlConnection(m_strConnectionString)
        m_scConnection.Open()
    End Sub
#End Region

#Region " Methods "
    Public Sub DoBackup(strDatabase As String, strFileName As String, strBackupName As String)
        ' The command is built as text, so the database name is bracket-quoted with ] doubled, and
        ' the path and backup name are N'' literals with ' doubled. NOINIT appends a new backup
        ' set to an existing file instead of overwriting it. STATS = 1 makes the server report
        ' progress every percent, and those reports arrive through InfoMessage.
        Dim strSql As String = "BACKUP DATABASE [" & strDatabase.Replace("]", "]]") & "] TO DISK = N'" & strFileName.Replace("'", "''") & "' WITH NOFORMAT, NOINIT, NAME = N'" & strBackupName.Replace("'", "''") & "', SKIP, NOREWIND, NOUNLOAD, STATS = 1"
        Using scCmd As New SqlCommand(strSql, m_scConnection)
            ' One hour in seconds, so a long backup is not cut off by the default timeout.
            scCmd.CommandTimeout = 60 * 60
            ' ExecuteScalar only runs the statement; its result is ignored.
            Call scCmd.ExecuteScalar()
        End Using
    End Sub
    Public Sub RestoreBackup(strDatabase As String, strFileName As String)
        ' Switches the session to master first, so this connection is not itself using the
        ' database that must become single-user and be restored. The connection stays on master
        ' after the method returns.
        Dim strSql As String = "USE [master];"
        Using scCmd As New SqlCommand(strSql, m_scConnection)
            Call scCmd.ExecuteScalar()
        End Using

        ' ROLLBACK IMMEDIATE disconnects other sessions and rolls back their open transactions, so
        ' the restore can get exclusive access.
        strSql = "ALTER DATABASE [" & strDatabase.Replace("]", "]]") & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE;"
        Using scCmd As New SqlCommand(strSql, m_scConnection)
            Call scCmd.ExecuteScalar()
        End Using

        ' FILE = 1 restores the first backup set in the file. Because DoBackup appends with
        ' NOINIT, a file that holds several sets restores its oldest one.
        strSql = "RESTORE DATABASE [" & strDatabase.Replace("]", "]]") & "] FROM  DISK = N'" & strFileName.Replace("'", "''") & "' WITH FILE = 1, NOUNLOAD, STATS = 1"
        ' The Try starts after the single-user switch, so if that switch fails, no MULTI_USER
        ' reset is attempted.
        Try
            Using scCmd As New SqlCommand(strSql, m_scConnection)
                scCmd.CommandTimeout = 60 * 60
                Call scCmd.ExecuteScalar()
            End Using
        Finally
            ' Others are let back in whether or not the restore succeeded.
            strSql = "ALTER DATABASE [" & strDatabase.Replace("]", "]]") & "] SET MULTI_USER;"
            Using scCmd As New SqlCommand(strSql, m_scConnection)
                Call scCmd.ExecuteScalar()
            End Using
        End Try
    End Sub

    Public Function GetDrives() As List(Of SqlDrive)
        Dim lstDrives As New List(Of SqlDrive)

        ' Where sys.dm_os_enumerate_fixed_drives exists, free space comes back in bytes and is
        ' divided by 1024*1024, so 5,368,709,120 bytes becomes 5120 MB. Otherwise xp_fixeddrives
        ' runs with no argument and then with 1, 2 and 3, and ':\' is appended to every name it
        ' returns.
        Dim strSql As String = "CREATE TABLE #fixdrv ([Name] SYSNAME NOT NULL, [FreeMB] INT NOT NULL);
IF EXISTS (SELECT 1 from sys.all_objects WHERE [name] = 'dm_os_enumerate_fixed_drives' AND [type] ='V' AND [is_ms_shipped] = 1)
BEGIN
	INSERT #fixdrv ([Name], [FreeMB]) SELECT [fixed_drive_path], [free_space_in_bytes] / (1024*1024) FROM sys.dm_os_enumerate_fixed_drives
END
ELSE
BEGIN
    INSERT #fixdrv ([Name], [FreeMB]) EXECUTE master.dbo.xp_fixeddrives 
    INSERT #fixdrv ([Name], [FreeMB]) EXECUTE master.dbo.xp_fixeddrives 1 
    INSERT #fixdrv ([Name], [FreeMB]) EXECUTE master.dbo.xp_fixeddrives 2 
    INSERT #fixdrv ([Name], [FreeMB]) EXECUTE master.dbo.xp_fixeddrives 3
    UPDATE #fixdrv SET [Name] = [Name] + ':\'
END
SELECT * FROM #fixdrv ORDER BY [Name];
DROP TABLE #fixdrv;"
        Using scCmd As New SqlCommand(strSql, m_scConnection)
            Using srReader As SqlDataReader = scCmd.ExecuteReader
                Try
                    While srReader.Read
                        ' Columns are read by position: 0 is the drive name and 1 is the free
                        ' megabytes.
                        lstDrives.Add(New SqlDrive(CStr(srReader(0)), CInt(srReader(1))))
                    End While
                Finally
                    srReader.Close()
                End Try
            End Using
        End Using

        ' Rows arrive ordered by name, so the list is sorted; it is empty if the query returns no
        ' rows.
        Return lstDrives
    End Function
    Public Function GetDirectory(strPath As String) As List(Of SqlDirectoryEntry)
        Dim lstEntries As New List(Of SqlDirectoryEntry)

        ' @Name is declared and left null, so only the listing branches run. Where
        ' sys.dm_os_enumerate_filesystem exists, it returns the level-0 entries of @Path, with
        ' is_directory inverted into IsFile. Otherwise one trailing backslash is cut from @Path
        ' and xp_dirtree lists one level with files included, so C:\Backup\ becomes C:\Backup and
        ' each FullName is C:\Backup\name. In both cases folders sort first, because IsFile 0
        ' comes before 1.
        Dim strSql As String = "DECLARE @Name NVARCHAR(255)
SELECT @Name = null;
CREATE TABLE #filetmpfin (Name NVARCHAR(255) NOT NULL, IsFile BIT NULL, FullName NVARCHAR(300) not NULL)
DECLARE @FullName NVARCHAR(300)
IF EXISTS (SELECT 1 from sys.all_objects WHERE name = 'dm_os_enumerate_filesystem' AND type = 'IF' AND is_ms_shipped = 1)
BEGIN
    IF (@Name is null)
    BEGIN
        INSERT #filetmpfin SELECT file_or_directory_name, 1 - is_directory, full_filesystem_path from sys.dm_os_enumerate_filesystem(@Path, '*') WHERE [level] = 0
    END
    IF (NOT @Name is null)
    BEGIN
    IF(@Path is null)
        SELECT @FullName = @Name
    ELSE
        SELECT @FullName = @Path 	+ convert(NVARCHAR(1), serverproperty('PathSeparator')) + @Name
        CREATE TABLE #filetmp3 ( Exist BIT NOT NULL, IsDir BIT NOT NULL, DirExist BIT NULL )
        INSERT #filetmp3 SELECT file_exists, file_is_a_directory, parent_directory_exists from sys.dm_os_file_exists(@FullName)
        INSERT #filetmpfin SELECT @Name, 1-IsDir, @FullName from #filetmp3 WHERE Exist = 1 or IsDir = 1
        DROP TABLE #filetmp3
    END
END
ELSE
BEGIN
    IF(@Name is null)
    BEGIN
    IF (right(@Path, 1) = '\')
        SELECT @Path= substring(@Path, 1, len(@Path) - charindex('\', reverse(@Path)))
    CREATE TABLE #filetmp (Name NVARCHAR(255) NOT NULL, depth int NOT NULL, IsFile BIT NULL )
    INSERT #filetmp EXECUTE master.dbo.xp_dirtree @Path, 1, 1
    INSERT #filetmpfin SELECT Name, IsFile, @Path + '\' + Name from #filetmp f
    DROP TABLE #filetmp
    END
    IF(NOT @Name is null)
    BEGIN
    IF(@Path is null)
        SELECT @FullName = @Name
    ELSE
        SELECT @FullName = @Path +  '\' + @Name
    IF (right(@FullName, 1) = '\')
        SELECT @Path= substring(@Path, 1, len(@FullName) - charindex('\', reverse(@FullName)))
    CREATE TABLE #filetmp2 ( Exist BIT NOT NULL, IsDir BIT NOT NULL, DirExist BIT NULL )
    INSERT #filetmp2 EXECUTE master.dbo.xp_fileexist @FullName
    INSERT #filetmpfin SELECT @Name, 1-IsDir, @FullName from #filetmp2 WHERE Exist = 1 or IsDir = 1
    DROP TABLE #filetmp2
    END
END
SELECT [Name], [IsFile], [FullName] FROM #filetmpfin ORDER BY [IsFile] ASC,[Name] ASC;
DROP TABLE #filetmpfin;"
        Using scCmd As New SqlCommand(strSql, m_scConnection)
            ' Unlike in the other methods, the path goes in as a typed parameter, so it needs no
            ' quoting.
            scCmd.Parameters.Add("@Path", SqlDbType.NVarChar).Value = strPath
            Using srReader As SqlDataReader = scCmd.ExecuteReader
                Try
                    While srReader.Read
                        ' Positions 0, 1 and 2 match the Name, IsFile and FullName columns of the
                        ' final SELECT.
                        lstEntries.Add(New SqlDirectoryEntry(CStr(srReader(0)), CBool(srReader(1)), CStr(srReader(2))))
                    End While
                Finally
                    srReader.Close()
                End Try
            End Using
        End Using
        Return lstEntries
    End Function

    Public Sub CopyRemoteFile(strRemotePath As String, strLocalPath As String)
        ' OPENROWSET BULK with SINGLE_BLOB returns the whole file as one row with one column,
        ' aliased b. The SQL Server service reads the path, so it must be reachable from the
        ' server, not from the client.
        Dim strSql As String = "SELECT CAST(b AS VARBINARY(MAX)) FROM OPENROWSET(BULK N'" & strRemotePath.Replace("'", "''") & "', SINGLE_BLOB) a(b)"
        Using scCmd As New SqlCommand(strSql, m_scConnection)
            ' SequentialAccess lets the reader stream the column instead of buffering the whole
            ' row, which SqlFieldStream relies on.
            Using srReader As SqlDataReader = scCmd.ExecuteReader(CommandBehavior.SequentialAccess)
                Try
                    ' If no row comes back, no local file is created.
                    If srReader.Read Then
                        ' FileMode.Create overwrites any existing local file.
                        Using sfsData As New FileStream(strLocalPath, FileMode.Create, FileAccess.Write, FileShare.None)
                            Using sroData As New SqlFieldStream(srReader, 0)
                                sroData.CopyTo(sfsData)
                            End Using
                        End Using
                    End If
                Finally
                    srReader.Close()
                End Try
            End Using
        End Using
    End Sub
#End Region

#Region " Event Handlers "
    ''' <summary>
    ''' Because it handles the connection's InfoMessage, this runs for messages from every command
    ''' on the connection, not only backup and restore.
    ''' </summary>
    Private Sub m_scConnection_InfoMessage(sender As Object, e As SqlInfoMessageEventArgs) Handles m_scConnection.InfoMessage
        ' Every server message is passed on by itself, including the STATS lines. The
        ' percentage is always 0, so the progress figure exists only in the message text.
        For Each scError As SqlError In e.Errors
            RaiseEvent BackupProgress(Me, New BackupProgressEventArgs(scError.Message, 0))
        Next
    End Sub
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Closes and disposes the shared connection once; the flag makes any later call do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.m_blnDisposed Then
            If disposing Then
                If m_scConnection IsNot Nothing Then
                    m_scConnection.Close()
                    m_scConnection.Dispose()
                End If
            End If
        End If
        Me.m_blnDisposed = True
    End Sub

    ''' <summary>
    ''' Releases the connection held since the constructor, so callers should wrap the object in a
    ''' Using block.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub
#End Region

End Class
