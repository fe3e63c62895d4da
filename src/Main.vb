Imports System.Data.SqlClient
Imports Win = System.Windows
Imports System.Security.Cryptography
Imports System.Text

Module Main
    Public Const AccountantConfigFilename As String = "ASAccountant.exe.config"
    Public Const BookKeeperConfigFilename As String = "ASBookKeeper.exe.config"
    Public Const TradeConfigFilename As String = "ASTrade.exe.config"
    Public Const HRMSConfigFilename As String = "HRMS.exe.config"
    Public Const MarketPlaceConfigFilename As String = "ASMarketPlace.exe.config"
    Public Const SalesManagementFilename As String = "SalesManagement.exe.config"
    Public Const InternetTradeAdminConfigFilename As String = "AdminTool.exe.config"

    Public Const SQLUserID As String = "sa"
    Public Const SQLUserPassword As String = "<SQL_SA_PASSWORD>"

    Public Const SQLLancher As String = "QuataVikLancher"    'SQL User for lancher 
    Public Const LoginsTable As String = "QuataVikLogins"    'Table for storing logins of application 
    Public Const SQLLancherPassword As String = "<SQL_LAUNCHER_PASSWORD>"   'password 
    Public Const AESPassword As String = "<AES_PASSWORD>"

    ''' <summary>
    ''' Selects which fSYSTEMTYPE row the login dialog writes and which name getMasterDB returns.
    ''' </summary>
    Public SystemType As SystemTypes
    Public Localization As Localizations
    Public ConfigFile As String
    Public ProductVersion As String

    Public Function GetExecutableFile() As String
        ' Drops the last seven characters by length alone, e.g. "ASTrade.exe.config" gives
        ' "ASTrade.exe". ConfigFile must end in ".config" or the result is wrong.
        Return Left(ConfigFile, ConfigFile.Length - ".config".Length)
    End Function
    Public Function ConnectionString(SQLServer As String, DbName As String, User As String, Password As String) As String
        Dim builder As New SqlConnectionStringBuilder
        builder.DataSource = SQLServer
        builder.InitialCatalog = DbName
        builder.UserID = User
        builder.Password = Password
        ' With pooling off, closing really ends the server session. Enlist off keeps the
        ' connection out of any ambient transaction.
        builder.Pooling = False
        builder.Enlist = False
        Return builder.ConnectionString
    End Function
    ''' <summary>
    ''' Returns an open connection, or Nothing if Open throws for any reason. The caller owns a
    ''' returned connection and must dispose it.
    ''' </summary>
    Public Function TryConnect(SQLServer As String, DbName As String, User As String, Password As String) As SqlConnection
        Dim connection As New SqlConnection
        connection.ConnectionString = ConnectionString(SQLServer, DbName, User, Password)
        Try
            connection.Open()
        Catch ex As Exception
            connection.Dispose()
            connection = Nothing
        End Try
        Return connection
    End Function


    Public Function getMasterDB() As String
        ' InternetTradeAdmin and any value outside the enum give an empty string.
        Select Case Main.SystemType
            Case SystemTypes.Accountant
                Return "AccMaster60"
            Case SystemTypes.BookKeeper
                Return "BKMaster60"
            Case SystemTypes.Trade
                Return "TMaster60"
            Case SystemTypes.MarketPlace
                Return "MPMaster60"
            Case SystemTypes.SalesManagement
                Return "SMMaster"
            Case SystemTypes.InternetTradeAdmin
                Return ""
            Case SystemTypes.HRMS
                Return "HRMaster"
            Case Else
                Return ""
        End Select
    End Function
    Public Function ExistsTable(connection As SqlConnection, TableName As String) As Boolean
        Using cmd As New SqlCommand
            cmd.Connection = connection
            ' OBJECT_ID yields NULL for an unknown name, so the count is 0. The type filter U
            ' limits matches to user tables, so a view with that name gives False.
            cmd.CommandText = " SELECT count(*) FROM sys.objects  WHERE object_id = OBJECT_ID(@TableName) AND type in (N'U')  "
            ' Nothing becomes an empty string so the parameter always has a value.
            cmd.Parameters.Add("@TableName", Data.SqlDbType.NVarChar, 776).Value = If(TableName, String.Empty)
            Return CInt(cmd.ExecuteScalar) = 1
        End Using
    End Function
    Public Function isServerAdmin(connection As SqlConnection) As Boolean
        Using cmd As New SqlCommand
            cmd.Connection = connection
            cmd.CommandText = "SELECT IS_SRVROLEMEMBER ('sysadmin')"
            ' True only when the query returns exactly 1.
            Return CInt(cmd.ExecuteScalar) = 1
        End Using
    End Function
    Public Function AES_Encrypt(input As String, pass As String) As Byte()

        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        ' The 32-byte key is built from the 16-byte MD5 of pass. The digest fills bytes 0–15, then
        ' is copied again from index 15, so bytes 15–30 hold the digest and byte 31 stays zero.
        Dim hash(31) As Byte
        Dim temp As Byte() = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes(pass))
        Array.Copy(temp, 0, hash, 0, 16)
        Array.Copy(temp, 0, hash, 15, 16)
        AES.Key = hash
        ' Uses the default PKCS7 padding, which rounds output up to whole 16-byte blocks. For
        ' example, a 10-byte UTF-8 input gives 16 bytes and a 16-byte input gives 32.
        AES.Mode = CipherMode.ECB

        Dim AESEncrypter As ICryptoTransform = AES.CreateEncryptor

        Dim Buffer As Byte() = Encoding.UTF8.GetBytes(input)

        Return AESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length)

    End Function
    ''' <summary>
    ''' Derives the key exactly as AES_Encrypt does, so it must get the same pass. With another
    ''' pass, the padding check throws or the text comes out wrong.
    ''' </summary>
    Public Function AES_Decrypt(input As Byte(), pass As String) As String
        Dim AES As New RijndaelManaged
        Dim Hash_AES As New MD5CryptoServiceProvider
        Dim hash(31) As Byte
        Dim temp As Byte() = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes(pass))
        Array.Copy(temp, 0, hash, 0, 16)
        Array.Copy(temp, 0, hash, 15, 16)
        AES.Key = hash
        AES.Mode = CipherMode.ECB
        Dim AESDecrypter As ICryptoTransform = AES.CreateDecryptor
        Return Encoding.UTF8.GetString(AESDecrypter.TransformFinalBlock(input, 0, input.Length))
    End Function


End Module

''' <summary>
''' The declaration order fixes the values 0–6 that are stored as fSYSTEMTYPE. Reordering would
''' change which stored row each product matches.
''' </summary>
Public Enum SystemTypes
    Accountant
    BookKeeper
    Trade
    MarketPlace
    SalesManagement
    InternetTradeAdmin
    HRMS
End Enum

Public Enum Localizations
    Armenia
    Georgia
End Enum
