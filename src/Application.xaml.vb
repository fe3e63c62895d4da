Class Application

    ''' <summary>
    ''' SysCon runs in an installed product's folder: the first product configuration file found
    ''' there, in the order of Main's constants, tells which product it is.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim configFiles() As String = {AccountantConfigFilename, BookKeeperConfigFilename, TradeConfigFilename, HRMSConfigFilename,
                                       MarketPlaceConfigFilename, SalesManagementFilename, InternetTradeAdminConfigFilename}
        Dim products() As SystemTypes = {SystemTypes.Accountant, SystemTypes.BookKeeper, SystemTypes.Trade, SystemTypes.HRMS,
                                         SystemTypes.MarketPlace, SystemTypes.SalesManagement, SystemTypes.InternetTradeAdmin}
        Dim index As Integer = Array.FindIndex(configFiles, Function(f) IO.File.Exists(f))
        If index < 0 Then
            MessageBox.Show(String.Format("No product configuration file is in the folder {0}.", Environment.CurrentDirectory), "SysCon", MessageBoxButton.OK, MessageBoxImage.Error)
            Shutdown()
            Return
        End If
        ConfigFile = configFiles(index)
        SystemType = products(index)

        ' The Georgian products are published under the company whose registry roots MainWindow uses.
        Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(GetExecutableFile())
        ProductVersion = info.ProductVersion
        Localization = If(info.CompanyName = "Apricot Software", Localizations.Georgia, Localizations.Armenia)

        Dim window As New MainWindow
        window.Show()
    End Sub
End Class
