Imports Microsoft.Data.Sqlite

Namespace Database
    Public Class conSQLite
        ''' <summary>
        ''' Built once in New. Each connection opened later, in a transaction or in
        ''' gfnc_getDataTable, reuses it.
        ''' </summary>
        Private m_strConnectionString As String
        ''' <summary>
        ''' Shared by the Begin, Execute and End calls. Only gfnc_blnBeginTransaction sets these
        ''' fields, and gfnc_blnEndTransaction clears both.
        ''' </summary>
        Private m_objConnection As SqliteConnection = Nothing
        Private m_objTransaction As SqliteTransaction = Nothing

        ''' <summary>
        ''' The file name is made full through System.IO, so a backslash path is mapped before it
        ''' reaches the native library. The existing file is opened, never created.
        ''' </summary>
        Public Sub New(ByVal strFileName As String, ByVal strPassword As String, ByVal blnReadOnly As Boolean)
            Dim objBuilder As New SqliteConnectionStringBuilder()

            objBuilder.DataSource = System.IO.Path.GetFullPath(strFileName)
            objBuilder.Password = strPassword
            objBuilder.Mode = If(blnReadOnly, SqliteOpenMode.ReadOnly, SqliteOpenMode.ReadWrite)
            m_strConnectionString = objBuilder.ToString
        End Sub

        ''' <summary>
        ''' Opens a dedicated connection and transaction. Call it before gfnc_blnExecute, which
        ''' relies on both fields. On a failure, EndTransaction(False) disposes any half-opened
        ''' connection and resets the fields before False returns.
        ''' </summary>
        Public Function gfnc_blnBeginTransaction() As Boolean
            Try
                m_objConnection = New SqliteConnection(m_strConnectionString)
                m_objConnection.Open()
                m_objTransaction = m_objConnection.BeginTransaction()
                Return True
            Catch ex As Exception
                gfnc_blnEndTransaction(False)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs one statement inside the open transaction. A failing statement returns False but
        ''' does not roll back; the caller decides that through gfnc_blnEndTransaction. Without a
        ''' begun transaction the Nothing connection throws here and False is returned.
        ''' </summary>
        Public Function gfnc_blnExecute(ByVal sqlCommand As String) As Boolean
            Try
                Using objCommand As SqliteCommand = m_objConnection.CreateCommand()
                    ' Microsoft.Data.Sqlite rejects a command that lacks the pending transaction
                    ' on its connection, so this assignment is required.
                    objCommand.Transaction = m_objTransaction
                    objCommand.CommandText = sqlCommand
                    objCommand.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Commits when blnCommit is True, else rolls back, then closes the connection. False when
        ''' that failed or no transaction was open.
        ''' </summary>
        Public Function gfnc_blnEndTransaction(ByVal blnCommit As Boolean) As Boolean
            Dim blnOK As Boolean = False

            ' Commit or Rollback may throw. blnOK then stays False, but the Finally block still
            ' disposes the connection so the file is not held open.
            Try
                If m_objTransaction IsNot Nothing Then
                    If blnCommit = True Then
                        m_objTransaction.Commit()
                    Else
                        m_objTransaction.Rollback()
                    End If
                    blnOK = True
                End If
            Catch ex As Exception

            Finally
                If m_objConnection IsNot Nothing Then m_objConnection.Dispose()
                m_objTransaction = Nothing
                m_objConnection = Nothing
            End Try

            Return blnOK
        End Function

        ''' <summary>
        ''' Does not use m_objConnection or the transaction. It opens and disposes its own
        ''' connection per query.
        ''' </summary>
        Public Function gfnc_getDataTable(ByVal sqlCommand As String) As DataTable
            Dim dtbData As New DataTable

            Try
                Using objConnection As New SqliteConnection(m_strConnectionString)
                    objConnection.Open()
                    Using objCommand As SqliteCommand = objConnection.CreateCommand()
                        objCommand.CommandText = sqlCommand
                        Using objReader As SqliteDataReader = objCommand.ExecuteReader()
                            ' Load takes its columns from the reader's schema, so the names follow
                            ' the SELECT, e.g. MIN(DATE).
                            dtbData.Load(objReader)
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Any error gives Nothing rather than an empty table, so callers must tell Nothing
                ' apart from zero rows.
                dtbData = Nothing
            End Try

            Return dtbData
        End Function
    End Class
End Namespace
