' Stores the settings of a GeoIP lookup step: the host name or IP address to look up, and up to
' five variable names that receive the country code, country, region, city and organization.
' ActionDescription turns these settings into a marked-up summary. ToString serializes the
' instance to JSON using the shared settings, leaving out the members marked JsonIgnore.
Option Explicit On
Option Strict On
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LiteDB

Public Class clsActionGeoIP


#Region "Class Props"
  Public Property _id As String
  Public Property ClassName As String = "GeoIP"
  Public Property ClassDesc As String = "GeoIP Lookup"

  <JsonIgnore>
  <BsonIgnore>
  Public Property ClassGroup As String = "Location"

  Public Property DNSOrIP As String = ""

  Public Property AssignCountryCodeTo As String = ""
  Public Property AssignCountryTo As String = ""
  Public Property AssignRegionTo As String = ""
  Public Property AssignCityTo As String = ""
  Public Property AssignOrganizationTo As String = ""
#End Region

  ''' <summary>
  ''' Each new instance receives a fresh key from TGlobals.UniqueKey.
  ''' </summary>
  Public Sub New()
    Me._id = ThinkAutomationCoreClasses.TGlobals.UniqueKey
  End Sub


  <JsonIgnore>
  <BsonIgnore>
  Public ReadOnly Property ActionDescription As String
    Get
      ' The value being looked up comes first, followed by "Set" and then the list of assignments.
      Dim strDescription As String = ThinkAutomationCoreClasses.TGlobals.MarkUp(Me.DNSOrIP, ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.Param1) + ThinkAutomationCoreClasses.TGlobals.MarkUp("Set", "", False)


      Dim strAssignments As String = ""

      ' Only non-empty target names are listed, always in this fixed order. A comma is added only
      ' once an earlier item exists, so with just AssignCountryTo "C" and AssignCityTo "T" the
      ' list reads "C = Country", a comma, then "T = City".
      If Me.AssignCountryCodeTo.Length > 0 Then
        strAssignments = ThinkAutomationCoreClasses.TGlobals.MarkUp($"{Me.AssignCountryCodeTo} = CountryCode ", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.AssignToColor)
      End If
      If Me.AssignCountryTo.Length > 0 Then
        If strAssignments.Length > 0 Then strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp(",", "", False)
        strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp($"{Me.AssignCountryTo} = Country ", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.AssignToColor)
      End If
      If Me.AssignRegionTo.Length > 0 Then
        If strAssignments.Length > 0 Then strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp(",", "", False)
        strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp($"{Me.AssignRegionTo} = Region ", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.AssignToColor)
      End If
      If Me.AssignCityTo.Length > 0 Then
        If strAssignments.Length > 0 Then strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp(",", "", False)
        strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp($"{Me.AssignCityTo} = City ", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.AssignToColor)
      End If
      If Me.AssignOrganizationTo.Length > 0 Then
        If strAssignments.Length > 0 Then strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp(",", "", False)
        strAssignments += ThinkAutomationCoreClasses.TGlobals.MarkUp($"{Me.AssignOrganizationTo} = Organization ", ThinkAutomationCoreClasses.TGlobals.Theme.SyntaxColor.AssignToColor)
      End If

      ' When no target name is set, the result ends right after "Set".
      Return strDescription + strAssignments

    End Get
  End Property

  Public Overrides Function ToString() As String
    Return JsonConvert.SerializeObject(Me, ThinkAutomationCoreClasses.TGlobals.JsonSettings)
  End Function

End Class
