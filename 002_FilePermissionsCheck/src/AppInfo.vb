''' <summary>
''' Holds shared constants: the product's display name and the addresses used to check for and
''' download newer versions.
''' </summary>
Public Class AppInfo

    Public Const PRODUCT_NAME As String = "File Permissions Check"

    Public Const LATEST_VERSION_URL As String = "http://www.softwarevendor.example/Software/FilePermissions/LatestVersionV2.xml"

    Public Const DOWNLOAD_URL As String = "http://www.softwarevendor.example/Software/FilePermissions/FilePermissionsCheckInstaller.zip"


End Class
