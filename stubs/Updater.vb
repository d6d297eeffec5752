' Stand-in for the maker's Prinovan.Updater library, which is not here: only the members that the
' program calls. It reads the first <Version> element of the latest-version XML at the given address,
' with no progress window; message boxes come from Microsoft.VisualBasic.
Imports System.Net
Imports System.Xml.Linq

Namespace Prinovan.Updater

    Public Class UpdateManager

        ''' <summary>
        ''' Set by ShowProxySettingsDialog and used by every later check; empty for a direct connection.
        ''' </summary>
        Private Shared _ProxyAddress As String = String.Empty

        Private ReadOnly _ProductName As String
        Private ReadOnly _CurrentVersion As Version
        Private ReadOnly _LatestVersionUrl As String
        Private ReadOnly _DownloadUrl As String

        Public Sub New(ProductName As String, CurrentVersion As Version, LatestVersionUrl As String, DownloadUrl As String)
            _ProductName = ProductName
            _CurrentVersion = CurrentVersion
            _LatestVersionUrl = LatestVersionUrl
            _DownloadUrl = DownloadUrl
        End Sub

        ''' <summary>
        ''' Offers the download when a newer version is published; says so when up to date only if
        ''' ShowUpToDateMessage is set. Failures reach the caller as exceptions.
        ''' </summary>
        Public Sub CheckForUpdatesWithProgressWindow(ShowUpToDateMessage As Boolean)
            Dim LatestVersion As Version
            Using Client As New WebClient
                If Not String.IsNullOrEmpty(_ProxyAddress) Then
                    Client.Proxy = New WebProxy(_ProxyAddress)
                End If
                LatestVersion = New Version(XDocument.Parse(Client.DownloadString(_LatestVersionUrl)).Descendants("Version").First().Value.Trim)
            End Using

            If LatestVersion > _CurrentVersion Then
                If MsgBox("Version " & LatestVersion.ToString & " of " & _ProductName & " is available (this is version " & _CurrentVersion.ToString & "). Do you want to download it now?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Update Available") = MsgBoxResult.Yes Then
                    Process.Start(_DownloadUrl)
                End If
            ElseIf ShowUpToDateMessage Then
                MsgBox(_ProductName & " is up to date (version " & _CurrentVersion.ToString & ").", MsgBoxStyle.Information, "No Update Available")
            End If
        End Sub

        ''' <summary>
        ''' Asks for the proxy address used by later checks; an empty answer means a direct connection.
        ''' </summary>
        Public Shared Sub ShowProxySettingsDialog()
            _ProxyAddress = InputBox("Proxy server address, for example http://proxy:8080 (leave empty to connect directly):", "Proxy Settings", _ProxyAddress).Trim
        End Sub

    End Class

End Namespace
