' Stand-in for the product's server: its record locks, kept in the Locks table.
Imports EnterpriseCommon.Core

Namespace Core
    ''' <summary>
    ''' Locks one record (table + key) for one user. Another user's lock refuses; the same user may lock
    ''' again. Unlocking removes the user's own lock.
    ''' </summary>
    Public Class ServerLocker
        Implements ILocker

        Private ReadOnly m_Table As String
        Private ReadOnly m_Key As String
        Private ReadOnly m_User As String

        Public Sub New(ByVal key As FilterSet, ByVal tableName As String, ByVal userName As String)
            m_Table = tableName
            m_User = userName
            Dim names As New List(Of String)(key.Keys)
            names.Sort(StringComparer.OrdinalIgnoreCase)
            Dim parts As New List(Of String)
            For Each k As String In names
                parts.Add(k & "=" & Convert.ToString(key(k), CultureInfo.InvariantCulture))
            Next
            m_Key = String.Join(";", parts)
        End Sub

        Public Function Lock(ByVal bLock As Boolean) As Boolean Implements ILocker.Lock
            Using cn As SqliteConnection = Database.Open(), tx As SqliteTransaction = cn.BeginTransaction()
                Dim holder As DataTable = Database.Query(cn, tx, "SELECT LockedBy FROM Locks WHERE TableName = @p0 AND RecordKey = @p1", m_Table, m_Key)
                If holder.Rows.Count > 0 AndAlso Not String.Equals(CStr(holder.Rows(0)(0)), m_User, StringComparison.OrdinalIgnoreCase) Then Return False
                If bLock Then
                    Database.Execute(cn, tx, "INSERT OR REPLACE INTO Locks (TableName, RecordKey, LockedBy, LockedAt) VALUES (@p0, @p1, @p2, @p3)", m_Table, m_Key, m_User, DateTime.Now)
                Else
                    Database.Execute(cn, tx, "DELETE FROM Locks WHERE TableName = @p0 AND RecordKey = @p1", m_Table, m_Key)
                End If
                tx.Commit()
                Return True
            End Using
        End Function
    End Class
End Namespace
