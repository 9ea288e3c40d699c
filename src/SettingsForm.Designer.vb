Imports System.Windows.Forms

Partial Class SettingsForm
    Inherits BrandedForm

    Private WithEvents LstProfiles As ListBox
    Private WithEvents BtnAdd As Button
    Private WithEvents BtnSaveEdit As Button
    Private WithEvents BtnDelete As Button
    Private WithEvents BtnRefreshAdapters As Button
    Private WithEvents ChkDhcp As CheckBox
    Private WithEvents ChkStartWithWindows As CheckBox
    Private WithEvents LnkDisclaimer As LinkLabel
    Private WithEvents BtnExport As Button
    Private WithEvents BtnImport As Button

    Private TxtProfileName As TextBox
    Private WithEvents CboInterface As ComboBox
    Private TxtIP As TextBox
    Private TxtSubnet As TextBox
    Private TxtGateway As TextBox

End Class
