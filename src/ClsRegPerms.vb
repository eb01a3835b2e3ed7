Imports System.IO
Imports System.Text
Imports System.Security.AccessControl
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32

Public Class ClsRegPerms
    ''' <summary>
    ''' Adds or strips allow rules for the Everyone account on the local machine's personal
    ''' certificate store key. Returns 0 on success and -1 on any exception, such as the process
    ''' lacking rights to change the key's permissions.
    ''' </summary>
    Public Function GrantRevokeLocalMachineMyCerts(ByVal bGrant As Boolean) As Integer
        Dim sKeyPath As String
        Dim sAccount As String = "Everyone"
        sKeyPath = "SOFTWARE\Microsoft\SystemCertificates\MY"
        Try
            Dim oBaseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default)
            Using oKey As RegistryKey = oBaseKey.OpenSubKey(sKeyPath, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.ChangePermissions)
                Dim oSecurity As RegistrySecurity = oKey.GetAccessControl(AccessControlSections.All)
                Dim oRule As RegistryAccessRule
                If bGrant Then
                    ' The first rule covers the key itself and inherits to subkeys. The second is
                    ' inherit-only for objects, so together read, write and delete reach the whole
                    ' subtree.
                    oRule = New RegistryAccessRule(sAccount, RegistryRights.ReadKey Or RegistryRights.WriteKey Or RegistryRights.Delete, InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow)
                    oSecurity.AddAccessRule(oRule)
                    oRule = New RegistryAccessRule(sAccount, RegistryRights.ReadKey Or RegistryRights.WriteKey Or RegistryRights.Delete, InheritanceFlags.ObjectInherit, PropagationFlags.InheritOnly, AccessControlType.Allow)
                    oSecurity.AddAccessRule(oRule)
                Else
                    ' RemoveAccessRuleAll matches on account and allow/deny type and ignores the
                    ' rights mask. TakeOwnership only fills the required argument, and every allow
                    ' rule for Everyone is removed.
                    oRule = New RegistryAccessRule(sAccount, RegistryRights.TakeOwnership, AccessControlType.Allow)
                    oSecurity.RemoveAccessRuleAll(oRule)
                End If
                ' The edited security descriptor has no effect until it is written back to the key
                ' here.
                oKey.SetAccessControl(oSecurity)
                oKey.Close()
                oBaseKey.Close()
            End Using
        Catch ex As Exception
            GrantRevokeLocalMachineMyCerts = -1
            Exit Function
        End Try
        GrantRevokeLocalMachineMyCerts = 0
    End Function
    ''' <summary>
    ''' Reads a packet made of a 4-byte length and a UTF-16 file path. It loads a certificate from
    ''' that file, deletes the file, and adds the certificate to the local machine's My store.
    ''' Returns 0 on success, -4 for a short or truncated packet, -6 if the certificate could not be
    ''' loaded or the file is missing, and -5 if the store could not be opened or written.
    ''' </summary>
    Public Function SaveCertLocalMachine(ByVal bIn() As Byte) As Integer
        Dim bFileName() As Byte
        Dim lLength As Integer
        Dim lResult As Integer = 0
        If bIn.Length > 3 Then
            lLength = BitConverter.ToInt32(bIn, 0)
            ReDim bFileName(0 To lLength - 1)
            If bIn.Length >= 4 + lLength Then
                Array.Copy(bIn, 4, bFileName, 0, lLength)
                Dim oCert As X509Certificate2 = Nothing
                Dim sFileName As String = System.Text.Encoding.Unicode.GetString(bFileName)
                Try
                    oCert = New X509Certificate2(sFileName)
                Catch ex As Exception
                    lResult = -6
                End Try
                ' The file is deleted whenever it exists, even when loading the certificate
                ' failed.
                If File.Exists(sFileName) Then
                    File.Delete(sFileName)
                Else
                    lResult = -6
                End If
                If lResult >= 0 Then
                    Try
                        ' X509Store with only a location opens the "My" store, so the certificate
                        ' lands in the machine's personal store.
                        Dim oStore As X509Store = New X509Store(StoreLocation.LocalMachine)
                        oStore.Open(OpenFlags.ReadWrite)
                        oStore.Add(oCert)
                        oStore.Close()
                    Catch ex As Exception
                        lResult = -5
                    End Try
                End If
            Else
                lResult = -4
            End If
        Else
            lResult = -4
        End If
        SaveCertLocalMachine = lResult
    End Function
End Class
