Option Strict On
Option Explicit On

Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Class clsThinkAutomationRegistry
    ''' <summary>
    ''' Getters read through these plain handles and setters write through the separate Write
    ''' handles, so reads still work when writing is not allowed.
    ''' </summary>
    Private ReadOnly rootRegKey As RegistryKey
    Private ReadOnly rootRegKeyWrite As RegistryKey
    Private ReadOnly rootRegKeyLicence As RegistryKey
    Private ReadOnly rootRegKeyLicenceWrite As RegistryKey
    Private ReadOnly Hive As String = "SOFTWARE\\LorlaRo\\ThinkAutomation\\5\\Settings"
    Private ReadOnly Hive32Bit As String = "SOFTWARE\\WOW6432Node\\LorlaRo\\ThinkAutomation\\5\\Settings"
    Private ReadOnly HiveLicence As String = "SOFTWARE\\LICENSES\\123-202001-19925"
    Private ReadOnly HiveLicence32Bit As String = "SOFTWARE\\WOW6432Node\\LICENSES\\123-202001-19925"
    ''' <summary>
    ''' True once the writable open of the settings key returns without throwing; set back to False
    ''' if the writable licence open throws.
    ''' </summary>
    Private ReadOnly blnWriteable As Boolean

    ''' <summary>
    ''' Written only by failed setters and never cleared, so it may describe an older failure.
    ''' </summary>
    Private strLastError As String = ""

    Public Sub New()
        Try
            ' The 64-bit-view key counts only if RootPath is non-empty; otherwise the 32-bit path
            ' is tried, and Hive keeps that path for every later open and for CreateRoots.
            rootRegKey = Registry.LocalMachine.OpenSubKey(Hive)
            If rootRegKey IsNot Nothing AndAlso Me.StringValue("RootPath").Length = 0 Then rootRegKey = Nothing

            If rootRegKey Is Nothing Then
                Hive = Hive32Bit
                rootRegKey = Registry.LocalMachine.OpenSubKey(Hive)
            End If

            Try
                ' OpenSubKey with write access throws when access is denied, which is what clears
                ' the flag; a missing key returns Nothing without throwing.
                rootRegKeyWrite = Registry.LocalMachine.OpenSubKey(Hive, True)
                blnWriteable = True
            Catch
                blnWriteable = False
            End Try

            ' The licence key falls back the same way, but any existing key is kept without
            ' checking a value.
            rootRegKeyLicence = Registry.LocalMachine.OpenSubKey(HiveLicence)
            If rootRegKeyLicence Is Nothing Then
                HiveLicence = HiveLicence32Bit
                rootRegKeyLicence = Registry.LocalMachine.OpenSubKey(HiveLicence)
            End If

            Try
                rootRegKeyLicenceWrite = Registry.LocalMachine.OpenSubKey(HiveLicence, True)
            Catch
                blnWriteable = False
            End Try

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Runs once, marked by Upgraded32Bit; returns False when already marked or on any exception,
    ''' including a missing 32-bit key, and the marker is written only after both loops, so a failed
    ''' run is retried next time.
    ''' </summary>
    Public Function CopyWOW6432NodeKeys() As Boolean
        Try
            Dim strKey As String
            Dim DataType As RegistryValueKind

            If Me.StringValue("Upgraded32Bit").Length > 0 Then Return False

            Dim rootReg32 As RegistryKey = Registry.LocalMachine.OpenSubKey(Hive32Bit)
            Dim rootRegLic32 As RegistryKey = Registry.LocalMachine.OpenSubKey(HiveLicence32Bit)
            For Each strKey In rootReg32.GetValueNames
                DataType = rootReg32.GetValueKind(strKey)
                ' DWORD values always overwrite; other kinds are copied as text only when the
                ' current string is empty, so a 32-bit Server=a is ignored when Server=b already
                ' exists.
                If DataType = RegistryValueKind.DWord Then
                    Me.IntegerValue(strKey) = CInt(rootReg32.GetValue(strKey, 0))
                ElseIf Me.StringValue(strKey).Length = 0 Then
                    Me.StringValue(strKey) = CStr(rootReg32.GetValue(strKey, ""))
                End If
            Next
            For Each strKey In rootRegLic32.GetValueNames
                If Me.LicenceStringValue(strKey, "").Length = 0 Then
                    Me.LicenceStringValue(strKey) = CStr(rootRegLic32.GetValue(strKey, ""))
                End If
            Next
            Me.StringValue("Upgraded32Bit") = "True"
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Grants full control to the Everyone group and the LocalSystem account on both writable keys.
    ''' SetPermission swallows its own errors, so True means only that both SIDs translated to
    ''' account names.
    ''' </summary>
    Public Function SetPermissions() As Boolean
        Try
            Dim addy = TryCast(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount)), NTAccount)
            SetPermission(addy.ToString, rootRegKeyWrite)
            SetPermission(addy.ToString, rootRegKeyLicenceWrite)
            addy = TryCast(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing).Translate(GetType(NTAccount)), NTAccount)
            SetPermission(addy.ToString, rootRegKeyWrite)
            SetPermission(addy.ToString, rootRegKeyLicenceWrite)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any failure, including a Nothing key, is ignored and leaves the key's access list as it was.
    ''' </summary>
    Private Sub SetPermission(ByVal User As String, ByVal Key As RegistryKey)
        Try
            Dim RegACL As RegistrySecurity = Key.GetAccessControl()
            ' InheritOnly makes the rule apply to subkeys that inherit it, not to the key itself.
            Dim regRule As RegistryAccessRule = New RegistryAccessRule(User, RegistryRights.FullControl, InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
            RegACL.AddAccessRule(regRule)
            Key.SetAccessControl(RegACL)
        Catch
        End Try
    End Sub

    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property

    ''' <summary>
    ''' Creates the paths the constructor settled on; the handles opened there are not refreshed, so
    ''' a new instance is needed to read or write keys created here.
    ''' </summary>
    Public Function CreateRoots() As Boolean
        Try
            Registry.LocalMachine.CreateSubKey(Hive)
            Registry.LocalMachine.CreateSubKey(HiveLicence)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public ReadOnly Property IsWriteable() As Boolean
        Get
            Return blnWriteable
        End Get
    End Property

    ''' <summary>
    ''' Default property, so reg("Name") reads a setting. A missing key, a missing or empty value,
    ''' or a read error returns DefaultValue. The setter also uses it: assigning "" with
    ''' DefaultValue "x" stores "x". Write failures, including having no writable handle, go to
    ''' LastError instead of being thrown.
    ''' </summary>
    Default Public Property StringValue(ByVal Setting As String, Optional DefaultValue As String = "") As String
        Get
            Try
                If rootRegKey IsNot Nothing Then
                    Dim strValue As String = CStr(rootRegKey.GetValue(Setting))
                    If strValue Is Nothing Then strValue = ""
                    If strValue.Length = 0 Then strValue = DefaultValue
                    Return strValue
                Else
                    Return DefaultValue
                End If
            Catch
                Return DefaultValue
            End Try
        End Get
        Set(ByVal value As String)
            Try
                If value.Length = 0 Then value = DefaultValue
                rootRegKeyWrite.SetValue(Setting, value)
            Catch
                strLastError = Err.Description
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same rules on the licence key, except that with no writable licence handle the write is
    ''' skipped without recording an error.
    ''' </summary>
    Public Property LicenceStringValue(ByVal Setting As String, Optional DefaultValue As String = "") As String
        Get
            Try
                If rootRegKeyLicence IsNot Nothing Then
                    Dim strValue As String = CStr(rootRegKeyLicence.GetValue(Setting))
                    If strValue Is Nothing Then strValue = ""
                    If strValue.Length = 0 Then strValue = DefaultValue
                    Return strValue
                Else
                    Return DefaultValue
                End If
            Catch
                Return DefaultValue
            End Try
        End Get
        Set(ByVal value As String)
            Try
                If value.Length = 0 Then value = DefaultValue
                If rootRegKeyLicenceWrite IsNot Nothing Then rootRegKeyLicenceWrite.SetValue(Setting, value)
            Catch
                strLastError = Err.Description
            End Try
        End Set
    End Property

    ''' <summary>
    ''' CInt of a missing value is 0 and a non-numeric value throws into the Catch, so 0 also means
    ''' absent or unreadable. The setter stores an Integer as a DWORD.
    ''' </summary>
    Public Property IntegerValue(ByVal Setting As String) As Integer
        Get
            Try
                If rootRegKey IsNot Nothing Then
                    Return CInt(rootRegKey.GetValue(Setting))
                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                rootRegKeyWrite.SetValue(Setting, value)
            Catch
                strLastError = Err.Description
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Looks for a non-empty pv value under a fixed EdgeUpdate client key, first in the machine's
    ''' 32-bit node, then for the current user; a missing key or any error gives False.
    ''' </summary>
    Public ReadOnly Property WebView2Installed() As Boolean
        Get
            Try
                Using key As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}")
                    If key IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(key.GetValue("pv"))) Then
                        Return True
                    End If
                End Using
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\EdgeUpdate\Clients\{F3017226-FE2A-4295-8BDF-00C3A9A7E4C5}")
                    If key IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(key.GetValue("pv"))) Then
                        Return True
                    End If
                End Using
                Return False
            Catch
                Return False
            End Try
        End Get
    End Property


End Class

''' <summary>
''' Every field starts as an empty string rather than Nothing, so callers can test Length without a
''' null check.
''' </summary>
Public Class clsCountry
    Public Name As String = ""
    Public NameFR As String = ""
    Public iso3166alpha As String = ""
    Public iso3166alpha3 As String = ""
    Public iso3166numeric As String = ""
    Public dialcode As String = ""
    Public trunkprefix As String = ""
    Public currencycode As String = ""
    Public currencyname As String = ""
End Class
