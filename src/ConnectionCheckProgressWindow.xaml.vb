Imports System.Data.SqlClient


Public Class ConnectionCheckProgressWindow
    Property SQLServer As String

    Private Async Sub ConnectionCheckProgressWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim server As String = SQLServer
        Try
            ' Task.Run keeps the blocking connection attempts off the UI thread, and Await resumes
            ' on the UI thread, so the message boxes and Close run there.
            Dim login As String = Await Task.Run(Function() FailedLogin(server))
            If login Is Nothing Then
                MessageBox.Show(String.Format("The connection to the server '{0}' succeeded.", server), "SysCon", MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show(String.Format("Cannot connect to the server '{0}' as '{1}'.", server, login), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' Exceptions raised inside FailedLogin, such as from the reader or the decryption,
            ' come back through the Await and are shown here.
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' The window closes after success, a failed login or an exception alike, so it stays open
        ' only while the check runs.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Connects as the product does: as sa, unless LoginWindow has stored the product's login,
    ''' which the launcher login reads. Returns the login that could not connect, or Nothing.
    ''' </summary>
    Private Function FailedLogin(server As String) As String
        Dim login As String = SQLUserID
        Dim password As String = SQLUserPassword
        ' When the launcher login cannot connect, TryConnect gives Nothing and the default login
        ' and password above are the ones tried.
        Dim launcher As SqlConnection = TryConnect(server, "master", SQLLancher, SQLLancherPassword)
        If launcher IsNot Nothing Then
            Using launcher
                ' A server without the logins table keeps the defaults instead of failing on the
                ' SELECT.
                If ExistsTable(launcher, LoginsTable) Then
                    Using cmd As New SqlCommand("SELECT fLOGIN, fDATA FROM " + LoginsTable + " WHERE fSYSTEMTYPE=@SYSTEMTYPE", launcher)
                        cmd.Parameters.Add("@SYSTEMTYPE", Data.SqlDbType.SmallInt).Value = SystemType
                        Using reader As SqlDataReader = cmd.ExecuteReader
                            ' Only the first matching row is used; with no row for this SystemType
                            ' the defaults stay.
                            If reader.Read Then
                                login = reader.GetString(0)
                                ' fDATA holds the password as AES_Encrypt wrote it with the same
                                ' AESPassword.
                                password = AES_Decrypt(CType(reader(1), Byte()), AESPassword)
                            End If
                        End Using
                    End Using
                End If
            End Using
        End If
        Dim connection As SqlConnection = TryConnect(server, getMasterDB(), login, password)
        If connection Is Nothing Then Return login
        ' Success is all that is needed, so the connection is closed at once and Nothing tells the
        ' caller no login failed.
        connection.Close()
        Return Nothing
    End Function
End Class
