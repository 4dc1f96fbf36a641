Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Namespace VelriVan
''' <summary>
''' Shared by every caller in the add-in, so changing a constant here changes every place that shows
''' it.
''' </summary>
Module SharedDefinitions
   '   store in common codes to avoid hard coding in multiple places

   Public Const ApplicationName As String = "ET GeoWizards"
   Public Const ProductVersion As String = "11.3"
   Public Const SupportedVersion As String = "10.3"
   Public Const ReleaseDate As String = "27 January 2017"
   ''' <summary>
   ''' Module-level and writable, so it holds one value for the whole add-in and starts False until
   ''' set.
   ''' </summary>
   Public LicenseChecked As Boolean = False

   ' Publicly used structures
   Friend Structure ScreenRectangle
      Dim Left As Integer
      Dim Top As Integer
      Dim Right As Integer
      Dim Bottom As Integer
   End Structure

   ''' <summary>
   ''' Each member holds the name of an attribute field, not a value read from it.
   ''' </summary>
   Friend Structure LinkRecord
      Dim sNameField As String
      Dim sDirectionField As String
      Dim sFromLevelField As String
      Dim sToLevelField As String
      Dim sFTCostField As String
      Dim sTFCostField As String
   End Structure

   ''' <summary>
   ''' Value type: assigning a NodeRecord, e.g. into RouteResult.FromNode, copies all members; unset
   ''' Z, M and CutOff stay 0.
   ''' </summary>
   Friend Structure NodeRecord
      Dim X As Double
      Dim Y As Double
      Dim Z As Double
      Dim M As Double
      Dim Name As String
      Dim Index As Integer
      Dim OID As Integer
      Dim CutOff As Double
   End Structure

   ''' <summary>
   ''' Polyline is a reference, so copies of a RouteResult share one polyline object; Result is
   ''' False until set.
   ''' </summary>
   Friend Structure RouteResult
      Dim Polyline As IPolyline
      Dim Directions As String
      Dim Result As Boolean
      Dim FromNode As NodeRecord
      Dim ToNode As NodeRecord
      Dim Cost As Double
   End Structure

   Friend Structure CustomerSummary
      Dim X As Double
      Dim Y As Double
      ''' <summary>
      ''' Long here but Integer in NodeRecord.OID; with Option Strict Off that assignment narrows
      ''' implicitly and throws OverflowException above Integer.MaxValue.
      ''' </summary>
      Dim OID As Long
      Dim NumCust As Integer
      Dim MaxDist As Double
      Dim TotDist As Double
      Dim Name As String
      Dim Type As String
   End Structure

   Public LicenseUsage As ETGWCommonApp.ETGuse

   Friend Const LicenseServerHelp As String = "1. License Server: - The name of the network computer that runs ET LicenseManager" & vbCrLf & "2. TCP Port - the port on which the License Server accepts incoming connections"
   Friend Const NoLicenseServerMessage As String = "Could not find a license server. Possible causes:" & vbCrLf & vbCrLf & "1. Network problem." & vbCrLf & vbCrLf & "2. Check Server name and TCP Port" & vbCrLf & vbCrLf & "3. ET LicenseManager is not running" & vbCrLf & vbCrLf & "Please contact your system administrator!"
   Friend Const NoLicenseAvailableMessage As String = "Could not obtain a license. Possible causes:" & vbCrLf & vbCrLf & "1. There is no license available." & vbCrLf & "2. All licenses are checked out" & vbCrLf & "3. The server is not licensed for this application or version." & vbCrLf & vbCrLf & "Please contact your system administrator!"
   Friend Const LicenseServerNotFoundMessage As String = "Could not find a license server." & vbCrLf & vbCrLf & "Please contact your system administrator!"

   ''' <summary>
   ''' The limits 100 and 300 appear only as message text; changing a checked limit leaves these
   ''' strings unchanged.
   ''' </summary>
   Friend Const SingleLayerLimit100Message As String = "The selected layer has more than 100 features!!!" & vbCrLf & "With the unregistered software, this function has a restriction of 100 features in the layer to be processed." & vbCrLf & "The registered product does not have any restrictions. Select Help ==> About for registration information"
   Friend Const MultiLayerLimit100Message As String = "One or more selected layers have more than 100 features!!!" & vbCrLf & "With the unregistered software this function has a restriction of 100 features in the layer to be processed." & vbCrLf & "The registered product does not have any restrictions. Select Help ==> About for registration information"
   Friend Const SingleLayerLimit300Message As String = "The selected layer has more than 300 features!!!" & vbCrLf & "With the unregistered software this function has a restriction of 300 features in the layer to be processed." & vbCrLf & "The registered product does not have any restrictions. Select Help ==> About for registration information"
   Friend Const NotLicensedMessage As String = "Not Licensed - Limited output!!!"
   Friend Const InputLayerTooLargeMessage As String = "The input layer exceeds the size allowed for the unregistered software!!!"
   Friend Const InputDataTooLargeMessage As String = "The input data exceeds the size allowed for the unregistered software!!! To check the capabilities of the function send sample data to support@vendor.example "
End Module

End Namespace
