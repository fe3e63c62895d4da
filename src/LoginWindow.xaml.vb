Imports System.Data.SqlClient


Public Class LoginWindow
    Property SQLServer As String

    ''' <summary>
    ''' Stores the entered login and its encrypted password for the current SystemType. SQLServer
    ''' must be set before this runs because it is the only server address used.
    ''' </summary>
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try

            Dim login As String = TBLogin.Text.Trim()
            ' The login is trimmed, but the password is used exactly as typed. It serves both as
            ' the connection credential and as the value that gets encrypted.
            Dim password As String = TBPassword.Password
            Using connection As New SqlConnection
                connection.ConnectionString = ConnectionString(SQLServer, "master", login, password)
                connection.Open()
                ' The steps below create a server login and a table, so the account must hold
                ' sysadmin. Otherwise the Catch shows this message and nothing is written.
                If Not isServerAdmin(connection) Then Throw New InvalidOperationException(String.Format("'{0}' must be a member of the sysadmin role.", login))
                Dim encryptedPassword() As Byte
                Using cmd As New SqlCommand
                    cmd.Connection = connection
                    cmd.CommandText = "SELECT count(*) FROM sys.server_principals  WHERE name ='" + SQLLancher + "'"
                    ' The fixed login is created only when no principal has that name, so running
                    ' this again does not fail on a duplicate.
                    If CInt(cmd.ExecuteScalar) = 0 Then
                        cmd.CommandText = "CREATE LOGIN  " + SQLLancher + " WITH PASSWORD = '" + SQLLancherPassword + "'"
                        cmd.ExecuteNonQuery()
                    End If
                End Using
                If Not ExistsTable(connection, LoginsTable) Then
                    Using cmd As New SqlCommand
                        cmd.Connection = connection
                        ' The table has no key. One row per system type is kept only by the count
                        ' check below.
                        cmd.CommandText = "CREATE TABLE " + LoginsTable + " (fSYSTEMTYPE smallint not null,fLOGIN nvarchar(255),fDATA varbinary(4000))"
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = "GRANT SELECT ON " + LoginsTable + " TO public"
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                encryptedPassword = AES_Encrypt(password, AESPassword)
                Using cmd As New SqlCommand
                    cmd.Connection = connection
                    cmd.CommandText = "SELECT COUNT(*) FROM " + LoginsTable + " WHERE fSYSTEMTYPE=@SYSTEMTYPE"
                    ' All three parameters are added before the count query so the same command
                    ' can then run the update or insert without rebuilding them.
                    cmd.Parameters.Add("@SYSTEMTYPE", Data.SqlDbType.SmallInt).Value = SystemType
                    cmd.Parameters.Add("@LOGIN", Data.SqlDbType.NVarChar).Value = login
                    cmd.Parameters.Add("@DATA", Data.SqlDbType.VarBinary, encryptedPassword.Length).Value = encryptedPassword
                    ' Exactly one existing row is updated in place. Zero rows, or more than one,
                    ' lead to an insert.
                    If CInt(cmd.ExecuteScalar) = 1 Then
                        cmd.CommandText = "UPDATE " + LoginsTable + " SET fLOGIN=@LOGIN, fDATA=@DATA WHERE fSYSTEMTYPE=@SYSTEMTYPE"
                    Else
                        cmd.CommandText = "INSERT INTO " + LoginsTable + "(fSYSTEMTYPE,fLOGIN,fDATA) VALUES(@SYSTEMTYPE,@LOGIN,@DATA)"
                    End If
                    cmd.ExecuteNonQuery()
                End Using

            End Using
            MessageBox.Show("The installation of application's login and password completed successfully.", "SysCon", MessageBoxButton.OK, MessageBoxImage.Asterisk)
            ' Closing with True happens only on success. Any exception keeps the window open after
            ' showing its message.
            Me.DialogResult = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub LoginWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TBLogin.Focus()

    End Sub
End Class
