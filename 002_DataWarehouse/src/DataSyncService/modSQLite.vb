Imports System.Data.SQLite
Imports System.IO
Imports Mitavan.Lib


Namespace DataSyncService
Module modSQLite


    ''' <summary>
    ''' Returns a new, unopened connection that the caller must open and dispose; if the database
    ''' file is missing it returns Nothing, unless createIfNull is set, in which case it first
    ''' creates the file and runs the schema.
    ''' </summary>
    Public Function MasterDBConnection(Optional ByVal createIfNull As Boolean = False) As SQLite.SQLiteConnection
        Dim DBPath As String = PMPointer.GetMasterDBPath
        ' Journal Mode=OFF turns off SQLite's rollback journal for every connection built from
        ' this string.
        Dim dbConSTR As String = String.Format("Data Source={0};Version=3;Journal Mode=OFF;", DBPath)


        Try
            If Not File.Exists(DBPath) Then
                If createIfNull Then
                    System.Data.SQLite.SQLiteConnection.CreateFile(DBPath)
                    Using c As New SQLite.SQLiteConnection(dbConSTR, True)
                        c.Open()
                        CreateMasterDBTables(c)
                    End Using
                Else
                    Return Nothing
                End If

            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            ' A database without its tables is not left behind for the next call to open.
            clsFiles.DeleteFile(DBPath)
            Return Nothing
        End Try


        Return New System.Data.SQLite.SQLiteConnection(dbConSTR, True)
    End Function
    Public Sub CreateMasterDBTables(ByRef conn As SQLite.SQLiteConnection)
        ' The schema is read from MasterSchema.sql in the entry assembly's folder and runs as one
        ' command, so the file may hold several statements.
        Dim sqlQuery As String = System.IO.File.ReadAllText(Directory.GetParent(System.Reflection.Assembly.GetEntryAssembly.Location).FullName & "\MasterSchema.sql")
        Dim statement As New SQLite.SQLiteCommand(sqlQuery, conn)
        statement.ExecuteNonQuery()
        statement.Dispose()
    End Sub
    ''' <summary>
    ''' Fill opens a closed connection itself and closes it again afterward; errors reach the
    ''' caller, unlike in AnyResults.
    ''' </summary>
    Public Sub FillTable(ByRef dt As DataTable, ByVal statement As String, ByRef conn As SQLite.SQLiteConnection)
        Dim sda As New SQLiteDataAdapter(statement, conn)
        sda.Fill(dt)
        sda.Dispose()
    End Sub
    ''' <summary>
    ''' Returns True when the statement yields at least one row; any error is logged with the
    ''' statement text and returns False, the same result as an empty query.
    ''' </summary>
    Public Function AnyResults(ByVal statement As String, ByRef conn As SQLite.SQLiteConnection) As Boolean
        Dim rval As Boolean = False
        Try
            Using cmd As New SQLiteCommand(statement, conn)
                Using data As SQLiteDataReader = cmd.ExecuteReader
                    rval = data.HasRows
                End Using
            End Using
        Catch ex As Exception
            Call WriteToEventLog("Error while trying to read results from statement: " & statement & vbNewLine & vbNewLine & ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
        End Try

        Return rval
    End Function

End Module
End Namespace
