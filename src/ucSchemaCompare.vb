' Compares the schema of a source, read either from a SQL Server connection or from a file,
' against a destination SQL Server database and lists the differences. The Compare button packs
' the chosen inputs into a WorkerParams and starts a BackgroundWorker. DoWork loads both schemas,
' matches tables and columns by name ignoring case, and returns a WorkerResult. Progress messages
' travel as WorkerStatus objects to ProgressChanged and leave through the StatusUpdated event via
' SetStatus. RunWorkerCompleted fills the list view and keeps both schemas in fields, which the
' Generate button passes to frmSqlDisplay.
Imports Valtatia.DatabaseUpgrade

''' <summary>
''' Making StatusUpdated the default event means the designer wires that event when the control is
''' double-clicked.
''' </summary>
<System.ComponentModel.DefaultEvent("StatusUpdated")> _
Public Class ucSchemaCompare

    ''' <summary>
    ''' Input for one run. DoWork takes the database branch for the source when
    ''' SourceConnectionString is not Nothing, and the file branch otherwise.
    ''' </summary>
    Private Class WorkerParams
        Public SourceConnectionString As String
        Public SourceFileName As String
        Public DestConnectionString As String
    End Class

    ''' <summary>
    ''' Output of DoWork, read back through e.Result. Both schemas ride along so Generate can use
    ''' them after the worker has finished.
    ''' </summary>
    Private Class WorkerResult
        Public Differences As New List(Of Difference)
        Public Source As Database
        Public Dest As Database
    End Class

    ''' <summary>
    ''' One row of the list view. SourceValue and DestValue stay Nothing for table-level rows built
    ''' with the two-argument constructor.
    ''' </summary>
    Private Class Difference
        Private _ObjectName As String
        Private _Description As String
        Private _SourceValue As String
        Private _DestValue As String

        Public ReadOnly Property ObjectName() As String
            Get
                Return _ObjectName
            End Get
        End Property
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property
        Public ReadOnly Property SourceValue() As String
            Get
                Return _SourceValue
            End Get
        End Property
        Public ReadOnly Property DestValue() As String
            Get
                Return _DestValue
            End Get
        End Property

        Public Sub New(ByVal strObjectName As String, ByVal strDescription As String)
            _ObjectName = strObjectName
            _Description = strDescription
        End Sub
        Public Sub New(ByVal strObjectName As String, ByVal strDescription As String, ByVal strSourceValue As String, ByVal strDestValue As String)
            _ObjectName = strObjectName
            _Description = strDescription
            _SourceValue = strSourceValue
            _DestValue = strDestValue
        End Sub
    End Class

    ''' <summary>
    ''' Passed as the UserState of ReportProgress. The short constructor gives 0 of 1, and that is
    ''' the only form DoWork uses.
    ''' </summary>
    Private Class WorkerStatus
        Public Text As String
        Public Current As Integer
        Public Max As Integer

        Public Sub New(ByVal strText As String)
            Text = strText
            Current = 0
            Max = 1
        End Sub
        Public Sub New(ByVal strText As String, ByVal intCurrent As Integer, ByVal intMax As Integer)
            Text = strText
            Current = intCurrent
            Max = intMax
        End Sub
    End Class

    Public Class StatusUpdatedEventArgs
        Inherits EventArgs

        Public Text As String
        Public Running As Boolean
        Public Current As Integer
        Public Max As Integer

        Public Sub New(ByVal strText As String, ByVal blnRunning As Boolean, ByVal intCurrent As Integer, ByVal intMax As Integer)
            Text = strText
            Running = blnRunning
            Current = intCurrent
            Max = intMax
        End Sub
    End Class
    Public Event StatusUpdated(ByVal sender As Object, ByVal e As StatusUpdatedEventArgs)

    ''' <summary>
    ''' WorkerReportsProgress must be True, or ReportProgress throws InvalidOperationException.
    ''' </summary>
    Private WithEvents m_bwWorker As New System.ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
    ''' <summary>
    ''' Schemas of the last successful comparison. They are Nothing until one completes, which keeps
    ''' Generate disabled.
    ''' </summary>
    Private m_dSource As Database
    Private m_dDest As Database

    Private Sub rbSourceSql_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSourceSql.CheckedChanged
        csSource.Enabled = rbSourceSql.Checked
    End Sub

    Private Sub rbSourceXml_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSourceXml.CheckedChanged
        txtSourceXmlFile.Enabled = rbSourceXml.Checked
        butSourceXmlBrowse.Enabled = rbSourceXml.Checked
    End Sub

    Private Sub butSourceXmlBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSourceXmlBrowse.Click
        Using dOpen As New System.Windows.Forms.OpenFileDialog
            dOpen.Title = "Select XML Schema File"
            dOpen.Filter = "XML Schema Files|*.xml|All Files (*.*)|*.*"

            If dOpen.ShowDialog = Windows.Forms.DialogResult.OK Then
                txtSourceXmlFile.Text = dOpen.FileName
            End If
        End Using
    End Sub

    Private Sub butCompare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCompare.Click
        Dim oParams As WorkerParams

        ' The buttons are disabled before starting because RunWorkerAsync throws while the worker
        ' is still busy. RunWorkerCompleted turns them back on.
        butCompare.Enabled = False
        butGenerate.Enabled = False

        If rbSourceSql.Checked Then
            oParams = New WorkerParams With {.SourceConnectionString = csSource.ConnectionString, .DestConnectionString = csDest.ConnectionString}
        Else
            ' SourceConnectionString is left Nothing here, and that is what makes DoWork load the
            ' file instead of connecting.
            oParams = New WorkerParams With {.SourceFileName = txtSourceXmlFile.Text, .DestConnectionString = csDest.ConnectionString}
        End If
        m_bwWorker.RunWorkerAsync(oParams)
    End Sub

    Private Sub butGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butGenerate.Click
        Using dSql As New frmSqlDisplay
            dSql.DatabaseSource = m_dSource
            dSql.DatabaseDest = m_dDest
            dSql.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Runs on a worker thread, so it reads inputs only from oParams and not from controls. Any
    ''' exception thrown here ends the run and arrives in RunWorkerCompleted as e.Error.
    ''' </summary>
    Private Sub m_bwWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_bwWorker.DoWork
        Dim oParams As WorkerParams = CType(e.Argument, WorkerParams)
        Dim dSource As Database
        Dim dDest As Database
        Dim lstDifferences As New List(Of Difference)
        Dim blnFound As Boolean

        If oParams.SourceConnectionString IsNot Nothing Then
            m_bwWorker.ReportProgress(0, New WorkerStatus("Connecting to source database..."))
            Using connDb As New System.Data.SqlClient.SqlConnection(oParams.SourceConnectionString)
                connDb.Open()
                ' The schema is read inside a transaction that is rolled back afterwards, so
                ' anything done through it is discarded.
                Using stDb As System.Data.SqlClient.SqlTransaction = connDb.BeginTransaction
                    m_bwWorker.ReportProgress(0, New WorkerStatus("Building source schema..."))

                    dSource = Schema.GetDatabaseSchema(connDb, stDb)

                    stDb.Rollback()
                End Using
                connDb.Close()
            End Using
        Else
            m_bwWorker.ReportProgress(0, New WorkerStatus("Loading source schema..."))
            dSource = Schema.LoadSchemaFromFile(oParams.SourceFileName)
        End If

        m_bwWorker.ReportProgress(0, New WorkerStatus("Connecting to destination database..."))
        Using connDb As New System.Data.SqlClient.SqlConnection(oParams.DestConnectionString)
            connDb.Open()
            Using stDb As System.Data.SqlClient.SqlTransaction = connDb.BeginTransaction
                m_bwWorker.ReportProgress(0, New WorkerStatus("Building destination schema..."))

                dDest = Schema.GetDatabaseSchema(connDb, stDb)

                stDb.Rollback()
            End Using
            connDb.Close()
        End Using

        m_bwWorker.ReportProgress(0, New WorkerStatus("Comparing schema..."))

        'Check for tables in source that aren't in dest...
        For Each tableSource As Table In dSource.Tables
            blnFound = False

            ' This is a linear scan, so each direction costs source tables times dest tables
            ' comparisons. Names match ignoring case, so Orders and ORDERS count as the same
            ' table.
            For Each tableDest In dDest.Tables
                If tableDest.TableName.Equals(tableSource.TableName, StringComparison.OrdinalIgnoreCase) Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                lstDifferences.Add(New Difference(tableSource.TableName, "Only in source"))
            End If
        Next

        'Check for tables in dest that aren't in source...
        For Each tableDest In dDest.Tables
            blnFound = False

            For Each tableSource As Table In dSource.Tables
                If tableSource.TableName.Equals(tableDest.TableName, StringComparison.OrdinalIgnoreCase) Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                lstDifferences.Add(New Difference(tableDest.TableName, "Only in dest"))
            End If
        Next

        'Check for fields...
        For Each tableSource As Table In dSource.Tables
            ' Only tables present on both sides reach the column checks. The Exit For after these
            ' checks stops at the first dest table whose name matches.
            For Each tableDest In dDest.Tables
                If tableDest.TableName.Equals(tableSource.TableName, StringComparison.OrdinalIgnoreCase) Then
                    'Check for fields in source not in dest...
                    For Each fld As Column In tableSource.Columns
                        blnFound = False

                        For Each fldDest As Column In tableDest.Columns
                            If fld.FieldName.Equals(fldDest.FieldName, StringComparison.OrdinalIgnoreCase) Then
                                blnFound = True
                                Exit For
                            End If
                        Next
                        If blnFound = False Then
                            lstDifferences.Add(New Difference(tableSource.TableName & "." & fld.FieldName, "Only in source", fld.ToString, String.Empty))
                        End If
                    Next

                    'Check for fields in dest not in source...
                    For Each fld As Column In tableDest.Columns
                        blnFound = False

                        For Each fldSource As Column In tableSource.Columns
                            If fld.FieldName.Equals(fldSource.FieldName, StringComparison.OrdinalIgnoreCase) Then
                                blnFound = True
                                Exit For
                            End If
                        Next
                        If blnFound = False Then
                            ' The row is named with the source table's spelling, which may differ
                            ' in case from the dest table it matched.
                            lstDifferences.Add(New Difference(tableSource.TableName & "." & fld.FieldName, "Only in dest", String.Empty, fld.ToString))
                        End If
                    Next

                    'Check for modified fields...
                    For Each colSource As Column In tableSource.Columns
                        For Each colDest As Column In tableDest.Columns
                            ' A column present on both sides is Changed when the type differs,
                            ' either type parameter differs, or the source allows nulls and the
                            ' dest does not. If a parameter comparison yields Nothing, the If
                            ' falls back to False and that parameter counts as unchanged. Example:
                            ' a column that is nullable in source and not nullable in dest gives
                            ' Changed. With the reverse, and the same type and parameters, no row
                            ' is added.
                            If colSource.FieldName.Equals(colDest.FieldName, StringComparison.OrdinalIgnoreCase) Then
                                'Check for differences in column definitions...
                                If colSource.FieldType = colDest.FieldType AndAlso _
                                    Not If(colSource.FieldTypeParam1 <> colDest.FieldTypeParam1, False) AndAlso _
                                    Not If(colSource.FieldTypeParam2 <> colDest.FieldTypeParam2, False) AndAlso _
                                    Not (colSource.IsNullable And Not colDest.IsNullable) Then

                                    'No changes for this field, continue...
                                    Exit For
                                End If

                                ' The row is labelled with the dest column's spelling. Exit For
                                ' then stops after the first dest column with a matching name.
                                lstDifferences.Add(New Difference(tableSource.TableName & "." & colDest.FieldName, "Changed", colSource.ToString, colDest.ToString))
                                Exit For
                            End If
                        Next
                    Next
                    Exit For
                End If
            Next
        Next

        ' Both schemas are returned with the list so that RunWorkerCompleted, on the UI thread,
        ' can store them in the fields.
        e.Result = New WorkerResult With {.Differences = lstDifferences, .Source = dSource, .Dest = dDest}
    End Sub

    ''' <summary>
    ''' This event runs on the thread that started the worker, the UI thread when Compare is
    ''' clicked, so SetStatus raises the event directly. Running is passed as True while progress
    ''' arrives.
    ''' </summary>
    Private Sub m_bwWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bwWorker.ProgressChanged
        Dim oStatus As WorkerStatus = CType(e.UserState, WorkerStatus)
        SetStatus(oStatus.Text, True, oStatus.Current, oStatus.Max)
    End Sub

    Private Sub m_bwWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bwWorker.RunWorkerCompleted
        Dim oResults As WorkerResult
        Dim oItem As ListViewItem

        ' An error message goes both to the status event, with Running False, and to a message
        ' box.
        If e.Error IsNot Nothing Then
            SetStatus(e.Error.Message, False, 0, 1)
            MsgBox("Error: " & e.Error.Message, MsgBoxStyle.Critical, "Error")
        Else
            SetStatus("Complete", False, 0, 1)

            oResults = CType(e.Result, WorkerResult)
            m_dSource = oResults.Source
            m_dDest = oResults.Dest

            ' The list is cleared only on success, so after an error the previous results stay
            ' visible.
            lvDifferences.Items.Clear()

            For Each dDiff As Difference In oResults.Differences
                oItem = New ListViewItem(dDiff.ObjectName)
                oItem.SubItems.Add(dDiff.Description)
                ' Table-level differences carry no values, so empty subitems keep the four columns
                ' aligned.
                If dDiff.SourceValue IsNot Nothing Then
                    oItem.SubItems.Add(dDiff.SourceValue)
                Else
                    oItem.SubItems.Add(String.Empty)
                End If
                If dDiff.DestValue IsNot Nothing Then
                    oItem.SubItems.Add(dDiff.DestValue)
                Else
                    oItem.SubItems.Add(String.Empty)
                End If

                lvDifferences.Items.Add(oItem)
            Next

            MsgBox("Operation complete", MsgBoxStyle.Information, "Complete")
        End If

        ' After an error, m_dSource keeps the value from any earlier successful run.
        butCompare.Enabled = True
        ' Generate needs the schemas of a successful comparison.
        butGenerate.Enabled = m_dSource IsNot Nothing
    End Sub

    ''' <summary>
    ''' Raises StatusUpdated on the control's thread. When called from another thread, it posts the
    ''' raise with BeginInvoke and returns without waiting for it.
    ''' </summary>
    Private Sub SetStatus(ByVal strStatus As String, ByVal blnRunning As Boolean, ByVal intCurrent As Integer, ByVal intMax As Integer)
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))))
        Else
            RaiseEvent StatusUpdated(Me, New StatusUpdatedEventArgs(strStatus, blnRunning, intCurrent, intMax))
        End If
    End Sub
End Class
