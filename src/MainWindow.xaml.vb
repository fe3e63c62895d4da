' Edits one product's settings in a WPF window and saves them on OK: the server name and demo flag
' in the XML config file, the UI culture under the current user's registry, the key-search options
' in two INI files, and the SQL Server backup folder in the local machine registry. On load,
' Main.SystemType and Main.Localization choose the product caption, icon and registry root, and
' decide which rows stay visible. Which rows are collapsed then decides what OK writes.
' GetConfigValue and SetConfigValue both go through GetSelectionPath, so a value is saved to the
' same element it was read from. The BackupKey field is opened during load and stays open so OK
' can write to it.
Imports System.Net
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32

Partial Public Class MainWindow

    Private FirstSectionName As String = "QuataVik"
    Private SecondSectionName As String = "LandeNix"
    ''' <summary>
    ''' Filled in by the load handler from the product and localization, then used as the
    ''' current-user subkey that holds the chosen culture.
    ''' </summary>
    Private ProductRegisteryRoot As String = ""

    ''' <summary>
    ''' Opened writable during load once the local instance's settings key is resolved, and left
    ''' open so OkButton_Click can compare and write BackupDirectory. It is Nothing or unresolved
    ''' whenever the backup folder row is collapsed.
    ''' </summary>
    Private BackupKey As RegistryKey
    Private firstActivation As Boolean = True

    ''' <summary>
    ''' Activated fires each time the window regains focus, so the flag limits the focus move to the
    ''' first activation.
    ''' </summary>
    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If firstActivation Then
            TEServerName.Focus()
            firstActivation = False
        End If
    End Sub


    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Dim IconFileName As String = ""
        ' Each branch sets the caption, icon and registry root for one product; for example, Trade
        ' under the Armenia localization gives the root Software\LandeNix\AS Trade 7. Only the
        ' Armenia branch handles InternetTradeAdmin and HRMS, and both collapse the language
        ' caption so the language list is skipped below.
        If Main.Localization = Localizations.Armenia Then
            Select Case Main.SystemType
                Case SystemTypes.Accountant
                    TBProduct.Text = "AS-Accountant 7"
                    IconFileName = "pack://application:,,,/Images/Accountant.ico"
                    ProductRegisteryRoot = "Software\LandeNix\AS Accountant 7"

                Case SystemTypes.BookKeeper
                    TBProduct.Text = "AS-BookKeeper 6"
                    IconFileName = "pack://application:,,,/Images/Accountant.ico"
                    ProductRegisteryRoot = "Software\LandeNix\AS BookKeeper 6"

                Case SystemTypes.Trade
                    TBProduct.Text = "AS-Trade 7"
                    IconFileName = "pack://application:,,,/Images/Trade.ico"
                    ProductRegisteryRoot = "Software\LandeNix\AS Trade 7"

                Case SystemTypes.MarketPlace
                    TBProduct.Text = "AS-MarketPlace 6"
                    IconFileName = "pack://application:,,,/Images/Trade.ico"
                    ProductRegisteryRoot = "Software\LandeNix\AS MarketPlace 6"

                Case SystemTypes.SalesManagement
                    TBProduct.Text = "AS-Sales Management 7"
                    IconFileName = "pack://application:,,,/Images/SalesManagement.ico"
                    ProductRegisteryRoot = "Software\LandeNix\SalesManagement 6"
                Case SystemTypes.InternetTradeAdmin
                    TBProduct.Text = "orders-portal.example administration tool"
                    ProductRegisteryRoot = "Software\LandeNix\InternetTrade Admin"
                    IconFileName = "pack://application:,,,/Images/B2B.ico"
                    TBLanguageCaption.Visibility = Visibility.Collapsed
                Case SystemTypes.HRMS
                    TBProduct.Text = "AS-HRMS 6"
                    ProductRegisteryRoot = "Software\LandeNix\AS HRMS 6"
                    IconFileName = "pack://application:,,,/Images/Accountant.ico"
                    TBLanguageCaption.Visibility = Visibility.Collapsed
            End Select
        Else
            Select Case Main.SystemType
                Case SystemTypes.Accountant
                    TBProduct.Text = "AS-Accountant 7"
                    IconFileName = "pack://application:,,,/Images/Accountant.ico"
                    ProductRegisteryRoot = "Software\Apricot Software\AS Accountant 7"

                Case SystemTypes.BookKeeper
                    TBProduct.Text = "AS-BookKeeper 6"
                    IconFileName = "pack://application:,,,/Images/ApricotFree.ico"
                    ProductRegisteryRoot = "Software\Apricot Software\AS BookKeeper 6"

                Case SystemTypes.Trade
                    TBProduct.Text = "AS-Trade 7"
                    IconFileName = "pack://application:,,,/Images/Trade.ico"
                    ProductRegisteryRoot = "Software\Apricot Software\AS Trade 7"

                Case SystemTypes.MarketPlace
                    TBProduct.Text = "AS-MarketPlace 6"
                    IconFileName = "pack://application:,,,/Images/ApricotTradeFree.ico"
                    ProductRegisteryRoot = "Software\Apricot Software\AS MarketPlace 6"

                Case SystemTypes.SalesManagement
                    TBProduct.Text = "AS-Sales Management 7"
                    IconFileName = "pack://application:,,,/Images/SalesManagement.ico"
                    ProductRegisteryRoot = "Software\Apricot Software\SalesManagement 7"
            End Select
        End If

        TBVersionValue.Text = Main.ProductVersion

        ' The converter turns the pack URI chosen above into an ImageSource for the window icon.
        Dim isc As New System.Windows.Media.ImageSourceConverter()
        ProductIcon.Source = TryCast(isc.ConvertFromString(IconFileName), System.Windows.Media.ImageSource)
        Try
            Dim cfgXmlDoc As New XmlDocument
            cfgXmlDoc.Load(Main.ConfigFile)

            TEServerName.Text = GetConfigValue(cfgXmlDoc, "ServerName")

            ' Only Accountant and Trade have a demo flag, and a stored "1" means checked; other
            ' products hide the row, and OK does not write DemoMode for them either.
            If Main.SystemType = SystemTypes.Accountant OrElse Main.SystemType = SystemTypes.Trade Then
                ChkDemoMode.IsChecked = GetConfigValue(cfgXmlDoc, "DemoMode") = "1"
            Else
                ChkDemoMode.Visibility = Visibility.Collapsed
                TBDemoCaption.Visibility = Visibility.Collapsed
            End If
            ' The language list is built only while its caption is still visible, which excludes
            ' the two products that collapsed it above.
            If TBLanguageCaption.Visibility = Visibility.Visible Then

                LanguageCombo.Items.Clear()

                ' The localization's own language is added first and English second, so index 0 is
                ' the local language. For example, Armenia with SalesManagement gives Armenian,
                ' English, Georgian, and Georgia with Trade gives Georgian, English, Armenian,
                ' Russian.
                If Main.Localization = Localizations.Armenia Then
                    LanguageCombo.Items.Add(New ComboBoxItem With {
                                            .Content = "Armenian",
                                            .Name = "Armenian",
                                            .Tag = "HY-AM"})

                Else
                    LanguageCombo.Items.Add(New ComboBoxItem With {
                                            .Content = "Georgian",
                                            .Name = "Georgian",
                                            .Tag = "KA-GE"})
                End If
                LanguageCombo.Items.Add(New ComboBoxItem With {
                                        .Content = "English",
                                        .Name = "English",
                                        .Tag = "EN-US"})


                If Main.SystemType = SystemTypes.SalesManagement AndAlso Main.Localization = Localizations.Armenia Then
                    LanguageCombo.Items.Add(New ComboBoxItem With {
                                            .Content = "Georgian",
                                            .Name = "Georgian",
                                            .Tag = "KA-GE"})
                End If

                If Main.Localization = Localizations.Georgia Then
                    LanguageCombo.Items.Add(New ComboBoxItem With {
                                            .Content = "Armenian",
                                            .Name = "Armenian",
                                            .Tag = "HY-AM"})
                End If


                If Main.Localization = Localizations.Georgia And Main.SystemType = SystemTypes.Trade Then
                    LanguageCombo.Items.Add(New ComboBoxItem With {
                                            .Content = "Russian",
                                            .Name = "Russian",
                                            .Tag = "RU-RU"})
                End If


                ' Selecting index 0 first keeps an item selected when no tag matches the stored
                ' culture, so the cast of SelectedItem in OkButton_Click has a value.
                LanguageCombo.SelectedIndex = 0

                Dim Key As RegistryKey
                Key = Registry.CurrentUser.OpenSubKey(ProductRegisteryRoot, False)

                Dim CultureName As String = ""
                ' A Culture value under the product's current-user key overrides the config file,
                ' which is only the fallback. The match below is an exact, case-sensitive
                ' comparison with the tags, so "EN-US" selects English but "en-US" leaves index 0.
                If Key IsNot Nothing AndAlso Key.GetValue("Culture") IsNot Nothing Then
                    CultureName = Key.GetValue("Culture").ToString
                Else
                    CultureName = GetConfigValue(cfgXmlDoc, "Culture")
                End If
                If Key IsNot Nothing Then Key.Close()

                'Set Combo Culture
                For Each item As ComboBoxItem In LanguageCombo.Items
                    If item.Tag.ToString = CultureName Then
                        LanguageCombo.SelectedItem = item
                        Exit For
                    End If
                Next


            End If


            ' These three products read the key search options from the INI file. The checkbox is
            ' the inverse of SearchFlag: a flag of 0 shows auto-search as checked and disables the
            ' manual search list.
            If Main.SystemType = SystemTypes.Accountant OrElse Main.SystemType = SystemTypes.Trade OrElse Main.SystemType = SystemTypes.SalesManagement Then
                Dim KeyFile As New IniFile
                KeyFile.Load("NetRockey4ND.ini")
                Dim SearchFlag As Boolean = KeyFile.GetKeyValue("Common", "SearchFlag")
                ChkAutoSearchKey.IsChecked = Not SearchFlag
                TEKeySearchList.Text = KeyFile.GetKeyValue("TCPUDP", "SearchList")
                TEKeySearchList.IsEnabled = SearchFlag
            Else
                ChkAutoSearchKey.Visibility = Visibility.Collapsed
                TBAutoSearchKeyCaption.Visibility = Visibility.Collapsed
                TEKeySearchList.Visibility = Visibility.Collapsed
                TBSKeySearchListCaption.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception
            ' Any failure while reading the config file or the INI file, including a setting that
            ' GetConfigValue cannot find, is reported and the window is closed.
            MessageBox.Show(ex.Message, My.Application.Info.ProductName)
            Me.Close()
        End Try

        If TEServerName.Text.Split("\"c)(0) = "127.0.0.1" OrElse _
            TEServerName.Text.Split("\"c)(0).ToLower = "(local)" OrElse _
            TEServerName.Text.Split("\"c)(0) = "." OrElse _
            TEServerName.Text.Split("\"c)(0).ToLower = Dns.GetHostName.ToLower Then
            ' A name with no instance part is the default instance, listed as MSSQLSERVER.
            Dim InstanceName As String = If(TEServerName.Text.Contains("\"), TEServerName.Text.Split("\"c)(1), "MSSQLSERVER")
            ' On a 64-bit system the Wow6432Node path is read, which holds the 32-bit registry
            ' view. Opening the key writable needs administrator rights, and a failure hides the
            ' backup row and ends the handler.
            If Environment.Is64BitOperatingSystem Then
                Try
                    BackupKey = Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Microsoft\Microsoft SQL Server\Instance Names\SQL", True)
                Catch ex As Exception
                    MessageBox.Show("To change backup path you must run tool as Administrator")
                    TEServerBackupFolder.Visibility = Visibility.Collapsed
                    ButtonChangeBackupFolder.Visibility = Visibility.Collapsed
                    TBBackupFolderCaption.Visibility = Visibility.Collapsed
                    Exit Sub
                End Try
                ' The Instance Names\SQL key, when present, maps the instance name to the registry
                ' subkey that holds that instance's settings.
                If BackupKey Is Nothing OrElse BackupKey.GetValue(InstanceName) Is Nothing Then
                    MessageBox.Show("SQL Server Name Is Not Valid")
                    TEServerBackupFolder.Visibility = Visibility.Collapsed
                    ButtonChangeBackupFolder.Visibility = Visibility.Collapsed
                    TBBackupFolderCaption.Visibility = Visibility.Collapsed
                Else
                    ' The value found under the instance name is a subkey name. Its MSSQLServer
                    ' child holds BackupDirectory, and that child is reopened writable into
                    ' BackupKey for use by OK.
                    Dim SectionName As String = "Software\Wow6432Node\Microsoft\Microsoft SQL Server\" + _
                        BackupKey.GetValue(InstanceName).ToString + _
                        "\MSSQLServer"
                    ' The lookup key is closed before the field is reassigned, so its handle is
                    ' released.
                    BackupKey.Close()
                    BackupKey = Registry.LocalMachine.OpenSubKey(SectionName, True)
                    TEServerBackupFolder.Text = BackupKey.GetValue("BackupDirectory").ToString
                End If
            Else
                ' This branch does the same lookup as the 64-bit one above, without the
                ' Wow6432Node segment.
                Try
                    BackupKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Microsoft SQL Server\Instance Names\SQL", True)
                Catch ex As Exception
                    MessageBox.Show("To change backup path you must run tool as Administrator")
                    TEServerBackupFolder.Visibility = Visibility.Collapsed
                    ButtonChangeBackupFolder.Visibility = Visibility.Collapsed
                    TBBackupFolderCaption.Visibility = Visibility.Collapsed
                    Exit Sub
                End Try
                If BackupKey Is Nothing OrElse BackupKey.GetValue(InstanceName) Is Nothing Then
                    MessageBox.Show("SQL Server Name Is Not Valid")
                    TEServerBackupFolder.Visibility = Visibility.Collapsed
                    ButtonChangeBackupFolder.Visibility = Visibility.Collapsed
                    TBBackupFolderCaption.Visibility = Visibility.Collapsed
                Else
                    Dim SectionName As String = "Software\Microsoft\Microsoft SQL Server\" + _
                        BackupKey.GetValue(InstanceName).ToString + _
                        "\MSSQLServer"
                    BackupKey.Close()
                    BackupKey = Registry.LocalMachine.OpenSubKey(SectionName, True)
                    TEServerBackupFolder.Text = BackupKey.GetValue("BackupDirectory").ToString
                End If
            End If
        Else
            ' A remote server name hides the backup row, and OK then skips the backup directory
            ' entirely.
            TEServerBackupFolder.Visibility = Visibility.Collapsed
            ButtonChangeBackupFolder.Visibility = Visibility.Collapsed
            TBBackupFolderCaption.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Function GetConfigValue(ByVal ConfigXmlDoc As XmlDocument, ByVal SettingName As String) As String
        ' The QuataVik section is tried before LandeNix. A setting missing from both throws, and
        ' during load that reaches the catch that shows the message and closes the window.
        Dim SettingElement As XmlNode = ConfigXmlDoc.SelectSingleNode(GetSelectionPath(SettingName, True))
        If SettingElement Is Nothing Then
            SettingElement = ConfigXmlDoc.SelectSingleNode(GetSelectionPath(SettingName, False))
        End If
        If SettingElement Is Nothing Then
            Throw New InvalidOperationException(String.Format("{0} setting is not found in the configuration file", SettingName))
        End If

        Return SettingElement.InnerText
    End Function

    Private Function GetSelectionPath(ByVal SettingName As String, ByVal QuataVik As Boolean) As String

        Dim ConfigSelectionPath As String = "configuration/applicationSettings/"

        ' Both prefixes produce a double slash, which XPath reads as the descendant axis, so the
        ' section may sit at any depth under applicationSettings. For Accountant with the QuataVik
        ' prefix the path is
        ' configuration/applicationSettings//QuataVik.Accountant.WPFClient.MySettings/setting[@name
        ' = 'ServerName']/value. It ends in the value element, so setting its text keeps the
        ' <setting><value> form that the product's configuration reader needs.
        ConfigSelectionPath += If(QuataVik, "/QuataVik.", "/LandeNix.")

        ' The product segment follows the prefix, so the section name takes the form
        ' prefix.product.MySettings, and the setting element inside it is picked by its name
        ' attribute.
        Select Case Main.SystemType
            Case SystemTypes.Accountant
                ConfigSelectionPath += "Accountant.WPFClient"
            Case SystemTypes.BookKeeper
                ConfigSelectionPath += "BookKeeper.WPFClient"
            Case SystemTypes.Trade
                ConfigSelectionPath += "Trade.WPFClient"
            Case SystemTypes.MarketPlace
                ConfigSelectionPath += "MarketPlace.WPFClient"
            Case SystemTypes.SalesManagement
                ConfigSelectionPath += "SalesManagement.WPFClient"
            Case SystemTypes.InternetTradeAdmin
                ConfigSelectionPath += "InternetTrade.Admin.WPFClient"
            Case SystemTypes.HRMS
                ConfigSelectionPath += "HRMS.WPFClient"
        End Select

        ConfigSelectionPath += ".MySettings/setting[@name = '" + SettingName + "']/value"

        Return ConfigSelectionPath

    End Function

    ''' <summary>
    ''' The lookup order matches GetConfigValue. Only the in-memory document changes here; nothing
    ''' reaches disk until OkButton_Click saves it.
    ''' </summary>
    Private Sub SetConfigValue(ByVal ConfigXmlDoc As XmlDocument, ByVal SettingName As String, ByVal value As String)
        Dim SettingElement As XmlNode = ConfigXmlDoc.SelectSingleNode(GetSelectionPath(SettingName, True))
        If SettingElement Is Nothing Then
            SettingElement = ConfigXmlDoc.SelectSingleNode(GetSelectionPath(SettingName, False))
        End If
        If SettingElement Is Nothing Then
            Throw New InvalidOperationException(String.Format("{0} setting is not found in the configuration file", SettingName))
        End If
        SettingElement.InnerText = value
    End Sub

    ''' <summary>
    ''' Unticking auto-search enables the manual search list, keeping it consistent with the state
    ''' set on load.
    ''' </summary>
    Private Sub SearchFlagChanged(sender As Object, e As RoutedEventArgs) Handles ChkAutoSearchKey.Click

        TEKeySearchList.IsEnabled = Not ChkAutoSearchKey.IsChecked

    End Sub

    ''' <summary>
    ''' The config document is edited in memory first, and the registry and INI writes happen before
    ''' it is saved at the end. If any step throws, the earlier registry and INI writes remain, the
    ''' config file is left unsaved, and the window stays open showing the error.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OkButton.Click
        Try
            Dim cfgXmlDoc As New XmlDocument
            cfgXmlDoc.Load(Main.ConfigFile)
            SetConfigValue(cfgXmlDoc, "ServerName", TEServerName.Text)
            If Main.SystemType = SystemTypes.Accountant OrElse Main.SystemType = SystemTypes.Trade Then
                ' An unchecked box, or one with no state, is stored as "0".
                SetConfigValue(cfgXmlDoc, "DemoMode", CStr(If(ChkDemoMode.IsChecked.GetValueOrDefault, 1, 0)))
            End If

            ' The visibility check guards BackupKey, which is only usable when load kept the row
            ' visible. The directory is written only when the text differs from the value
            ' currently stored.
            If Not TEServerBackupFolder.Visibility = System.Windows.Visibility.Collapsed Then
                If TEServerBackupFolder.Text <> BackupKey.GetValue("BackupDirectory").ToString Then
                    BackupKey.SetValue("BackupDirectory", TEServerBackupFolder.Text)
                End If
            End If

            'Set Language
            ' Only products whose language list is filled on load (the caption stays visible) have
            ' a culture to store.
            If TBLanguageCaption.Visibility = Visibility.Visible Then
                Dim Key As RegistryKey
                ' CreateSubKey opens the key or creates it, so the first save for a product also
                ' creates its culture key.
                Key = Registry.CurrentUser.CreateSubKey(ProductRegisteryRoot)
                Key.SetValue("Culture", CType(LanguageCombo.SelectedItem, ComboBoxItem).Tag.ToString)
                Key.Close()
            End If

            If Main.SystemType = SystemTypes.Accountant OrElse Main.SystemType = SystemTypes.Trade OrElse Main.SystemType = SystemTypes.SalesManagement Then
                Dim KeyFile As New IniFile
                Dim CliCfgFile As New IniFile
                KeyFile.Load("NetRockey4ND.ini")
                CliCfgFile.Load("CliCfg.ini")
                ' Both INI files receive the same values. A checked box stores SearchFlag 0, which
                ' is the same inversion that load applies when reading it back.
                If ChkAutoSearchKey.IsChecked Then
                    KeyFile.SetKeyValue("Common", "SearchFlag", "0")
                    CliCfgFile.SetKeyValue("Common", "SearchFlag", "0")
                Else
                    KeyFile.SetKeyValue("Common", "SearchFlag", "1")
                    CliCfgFile.SetKeyValue("Common", "SearchFlag", "1")
                End If
                ' The list is written only when it is enabled, that is, when auto-search is off;
                ' otherwise each file keeps its previous list.
                If TEKeySearchList.IsEnabled Then
                    Dim SearchKeyList As String = TEKeySearchList.Text
                    KeyFile.SetKeyValue("TCPUDP", "SearchList", SearchKeyList)
                    CliCfgFile.SetKeyValue("TCPUDP", "SearchList", SearchKeyList)
                End If
                KeyFile.Save("NetRockey4ND.ini")
                CliCfgFile.Save("CliCfg.ini")
            End If

            cfgXmlDoc.Save(Main.ConfigFile)

            MessageBox.Show("All Settings Saved", "SysCon", MessageBoxButton.OK, MessageBoxImage.Information)

            Me.Close()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The trimmed server name from the text box is passed to a modal window owned by this one, so
    ''' unsaved edits are used without first pressing OK.
    ''' </summary>
    Private Sub ButtonCheckServer_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonCheckServer.Click
        Dim myWindow As New ConnectionCheckProgressWindow
        myWindow.Owner = Me
        myWindow.SQLServer = TEServerName.Text.Trim

        myWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' As with the connection check, the trimmed, unsaved server name is handed to a modal window
    ''' owned by this one.
    ''' </summary>
    Private Sub ButtonChangeSALogin_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonChangeSALogin.Click
        Dim myWindow As New LoginWindow
        myWindow.Owner = Me
        myWindow.SQLServer = TEServerName.Text.Trim

        myWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' The folder picker is preset only when the current text names an existing directory. Any
    ''' result other than Cancel replaces the text, and the new path reaches the registry only when
    ''' OK is pressed.
    ''' </summary>
    Private Sub ButtonChangeBackupFolder_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonChangeBackupFolder.Click
        Dim folderBrowse As New System.Windows.Forms.FolderBrowserDialog
        If IO.Directory.Exists(TEServerBackupFolder.Text.Trim) Then
            folderBrowse.SelectedPath = TEServerBackupFolder.Text
        End If
        If folderBrowse.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
            TEServerBackupFolder.Text = folderBrowse.SelectedPath
        End If

    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' PreviewKeyDown runs before focused child controls see the key, so Escape closes the window
    ''' from any field, but only when no modifier key is held.
    ''' </summary>
    Private Sub Esc_Click(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyDown
        If (Keyboard.Modifiers = ModifierKeys.None And e.Key = Key.Escape) Then
            Me.Close()
        End If
    End Sub
End Class
