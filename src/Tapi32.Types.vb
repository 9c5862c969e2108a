Option Strict Off
Option Explicit On
Imports System.Text
Imports isn = UCClient.Interfaces
Imports ucd = UCClient.dbPacket
Imports System.Runtime.InteropServices.Marshal
Imports ucb = UCClient.Base
Imports System.ServiceProcess
Imports System.Net.WebSockets
Imports UCClient

Partial Public Class Tapi32

    ''' <summary>
    ''' Only entity 0 is read. Its Equipment\LocationAreaId picks the gLocations sub-packet named
    ''' "Loc" plus that id, and the country and area codes from that packet are written as
    ''' NUL-terminated strings into the two caller buffers: UTF-16 when bWide is set, ASCII
    ''' otherwise. Errors are logged by HandleError, and Resume Next carries on with the following
    ''' statement, so the function returns 0 in every case.
    ''' </summary>
    Public Function tapiGetLocationInfo(ByVal bWide As Boolean, ByVal lpszCountryCode As Long, ByVal lpszCityCode As Long) As Integer
        On Error GoTo oops
        Dim iIndex As Integer
        Dim sCountry As String
        Dim sArea As String
        Dim packet As dbPacket = Nothing, locInfo As dbPacket
        Dim locId As Integer

        With m_Entities
            For iIndex = 0 To 0

                locInfo = .Item(iIndex)
                If locInfo IsNot Nothing Then


                    locId = CInt(locInfo.Value("Equipment\LocationAreaId", 0))
                    packet = gLocations.SubPacket("Loc" & CStr(locId), False)

                End If

                ' With no entity or no matching location, an empty packet is used, so both Value
                ' calls fall back to their empty defaults and the caller still receives two empty
                ' strings.
                If packet Is Nothing Then packet = New dbPacket
                sCountry = CStr(packet.Value("Country\Code", ""))
                ' The area code is stored with the country prefix in front and is cut after it:
                ' Country\Code "49" with Area\Code "4930" gives Mid("4930", 3) = "30".
                sArea = Mid$(CStr(packet.Value("Area\Code", "")), Len(sCountry) + 1)
                ' Both codes are forced to "999" only when m_Special equals specialMirage and the
                ' packet is not valid.
                If m_Special = specialMirage AndAlso Not packet.Valid Then
                    sCountry = "999"
                    sArea = "999"
                End If
                If bWide Then
                    ' Byte counts include the terminator at two bytes per UTF-16 char, so "49"
                    ' takes (2 + 1) * 2 = 6 bytes, and the caller's buffers must hold that many.
                    Copy(System.Text.Encoding.Unicode.GetBytes(sCountry & vbNullChar), 0, CType(lpszCountryCode, IntPtr), (Len(sCountry) + 1) * 2)
                    Copy(System.Text.Encoding.Unicode.GetBytes(sArea & vbNullChar), 0, CType(lpszCityCode, IntPtr), (Len(sArea) + 1) * 2)
                Else
                    ' ASCII encodes each char as one byte, with non-ASCII chars becoming '?', so
                    ' Len + 1 matches the encoded array.
                    Copy(System.Text.Encoding.ASCII.GetBytes(sCountry & vbNullChar), 0, CType(lpszCountryCode, IntPtr), Len(sCountry) + 1)
                    Copy(System.Text.Encoding.ASCII.GetBytes(sArea & vbNullChar), 0, CType(lpszCityCode, IntPtr), Len(sArea) + 1)
                End If

                Exit For
            Next
        End With

        Return 0

        Exit Function
oops:
        TapiDef.HandleError("Tapi32.tapiGetLocationInfo", Err())
        Resume Next
    End Function

    ''' <summary>
    ''' The UcInstalled flag under HKLM\SOFTWARE\UcTapi blocks a second install. A truthy value
    ''' returns the error code and changes nothing; otherwise the flag is set to 1 and 0 is
    ''' returned. A missing value or key reads as not installed.
    ''' </summary>
    Public Function TUISPI_providerInstall(ByVal lpfnUIDLLCallback As Long, ByVal hwndOwner As Int32, ByVal dwPermanentProviderID As Int32) As Integer
        On Error GoTo oops

        TapiDef.DebugOutput(1, "TUISPI_providerInstall: {0}", dwPermanentProviderID)
        If TapiDef.IsTrue(CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "UcInstalled", 0))) Then
            Return &H80000056
        Else
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "UcInstalled", 1)
            Return 0
        End If
        Exit Function
oops:
        TapiDef.HandleError("Tapi32.TUISPI_providerInstall", Err())
        Resume Next
    End Function

    ''' <summary>
    ''' Clears the flag unconditionally, so a later TUISPI_providerInstall succeeds again.
    ''' </summary>
    Public Function TUISPI_providerRemove(ByVal lpfnUIDLLCallback As Long, ByVal hwndOwner As Int32, ByVal dwPermanentProviderID As Int32) As Integer
        On Error GoTo oops
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\UcTapi", "UcInstalled", 0)
        TapiDef.DebugOutput(1, "TUISPI_providerRemove: {0}", dwPermanentProviderID)
        Return 0
        Exit Function
oops:
        TapiDef.HandleError("Tapi32.TUISPI_providerRemove", Err())
        Resume Next
    End Function


    Public Structure CallId
        Dim Id As String
        Dim Time As Date
        Dim dwCallId As Integer
    End Structure

    Public Structure Device
        Dim Index As Integer
        Dim DeviceIndex As Integer
        Dim Id As String
        Dim ShortName As String
        Dim Name As String
    End Structure


    Private Const specialMirage As String = "Mirage"

    Public Class TapiObject
        Public Handle As Integer
        Public TspHandle As Integer
        Public Type As String
        Public Id As String
        Public LineHandle As Integer
        Public LineIndex As Integer
        Public LineInstance As Integer
        Public LastState As String
        Public oObject As dbPacket
        Public EventProc As isn.LineEvent_Delegate64
    End Class
End Class
