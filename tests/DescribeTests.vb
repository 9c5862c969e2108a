''' <summary>Describe the devices and the provider, with the too-small and bad-device answers.</summary>
Public Class DescribeTests

    <Fact>
    Public Sub DevCapsAndAddressCaps()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Dim p As IntPtr = host.Alloc(400)
            ' Device 9 is past the four devices a normal start loads, so it gets the bad-device
            ' answer before any buffer size is looked at.
            Assert.Equal(&H80000002, tapi.lineGetDevCaps(False, 1, 9, &H20001, 0, p.ToInt64))
            ' Too small: what fits is copied, success, and the size needed (plus 1000) at offset 4.
            Marshal.WriteInt32(p, 100)
            ' Offset 0 is dwTotalSize; writing 100 there makes the 400-byte block look too small
            ' without reallocating it.
            Assert.Equal(0, tapi.lineGetDevCaps(False, 1, 0, &H20001, 0, p.ToInt64))
            Assert.Equal(252 + 1000, Host.Int(p, 4))
            Marshal.WriteInt32(p, 400)
            ' With the first argument True the string format at offset 40 reads 3, and the name is
            ' UTF-16 at the offset stored at 36, so it is read with PtrToStringUni instead of
            ' Host.Text.
            Assert.Equal(0, tapi.lineGetDevCaps(True, 1, 0, &H20001, 0, p.ToInt64))
            Assert.Equal(3, Host.Int(p, 40))
            Assert.Equal("Alice Smith", Marshal.PtrToStringUni(p + Host.Int(p, 36)))

            Assert.Equal(&H80000002, tapi.lineGetAddressCaps(False, 1, 9, 0, &H20001, 0, p.ToInt64))
            ' Device 1 is the second device in short-name order, so its address 0 reports the
            ' number 202 as ANSI text.
            Assert.Equal(0, tapi.lineGetAddressCaps(False, 1, 1, 0, &H20001, 0, p.ToInt64))
            Assert.Equal("202", Host.Text(p, 16))
            ' Address caps follow the same too-small rule: the call still runs, and offset 4
            ' reports 228 plus 1000.
            Marshal.WriteInt32(p, 100)
            tapi.lineGetAddressCaps(False, 1, 1, 0, &H20001, 0, p.ToInt64)
            Assert.Equal(228 + 1000, Host.Int(p, 4))
        End Using
    End Sub

    <Fact>
    Public Sub LineAndAddressStatus()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Dim hLine As Integer = host.Open(tapi, 0)
            ' The first LINEDEVSTATE message shows the open has gone through before the status
            ' calls rely on the handle.
            host.WaitFor(Function(m) m.dwMsg = 8)
            Dim p As IntPtr = host.Alloc(500)
            ' The value 1 is a device index, not a handle this application got from lineOpen, so
            ' it is refused as a line handle.
            Assert.Equal(&H8000002B, tapi.lineGetLineDevStatus(False, 1, p.ToInt64))
            Assert.Equal(0, tapi.lineGetLineDevStatus(False, hLine, p.ToInt64))
            Assert.Equal(&H1DC, Host.Int(p, 8))
            Assert.Equal(&H44, Host.Int(p, 56))
            Marshal.WriteInt32(p, 100)
            ' Unlike lineGetDevCaps, a 100-byte status buffer is refused outright rather than
            ' partly filled.
            Assert.Equal(&H8000004D, tapi.lineGetLineDevStatus(False, hLine, p.ToInt64))

            Marshal.WriteInt32(p, 64)
            ' A 64-byte buffer passes but 60 does not, so the line between acceptance and refusal
            ' for address status lies in that range.
            Assert.Equal(0, tapi.lineGetAddressStatus(False, hLine, 0, p.ToInt64))
            Assert.Equal(7, Host.Int(p, 28))
            Marshal.WriteInt32(p, 60)
            Assert.Equal(&H8000004D, tapi.lineGetAddressStatus(False, hLine, 0, p.ToInt64))
            Assert.Equal(&H8000002B, tapi.lineGetAddressStatus(False, 1, 0, p.ToInt64))

            Assert.Equal(&H80000042, tapi.lineGetID(False, hLine, 0, 0, 1, p.ToInt64, "tapi/line", 0))
            Assert.Equal(0, tapi.lineGetDevConfig(False, 0, p.ToInt64, "tapi/line"))
            ' Getting and setting the device configuration both answer success.
            Assert.Equal(0, tapi.lineSetDevConfig(False, 0, p.ToInt64, 0, "tapi/line"))
            ' The icon's whole handle fills the pointer-sized slot, and the icon is kept.
            Marshal.WriteInt64(p, -1)
            Assert.Equal(0, tapi.lineGetIcon(False, 0, "tapi/line", p.ToInt64))
            Dim hIcon As Long = Marshal.ReadInt64(p)
            ' The slot was first filled with all bits set; if only the low 4 bytes were written,
            ' the high half would still read -1.
            Assert.NotEqual(-1L, hIcon >> 32)
            tapi.lineGetIcon(False, 0, "tapi/line", p.ToInt64)
            Assert.Equal(hIcon, Marshal.ReadInt64(p))
        End Using
    End Sub

    <Fact>
    Public Sub ProviderCountryAndTranslation()
        Using host As New Host
            Dim tapi As Tapi32 = host.Start()
            Dim p As IntPtr = host.Alloc(200)
            Assert.Equal(0, tapi.lineGetProviderList(False, &H20001, p.ToInt64))
            ' Offset 12 counts one provider, and its file name is ANSI text at &H24, just after
            ' that provider's entry.
            Assert.Equal(1, Host.Int(p, 12))
            Assert.Equal("UCFull.tsp", Marshal.PtrToStringAnsi(p + &H24))

            Assert.Equal(0, tapi.lineGetCountry(False, 44, &H20001, p.ToInt64))
            Assert.Equal(68, Host.Int(p, 8))
            Marshal.WriteInt32(p, 60)
            ' A 60-byte buffer is below what the country list takes, so the call is refused.
            Assert.Equal(&H8000004D, tapi.lineGetCountry(False, 44, &H20001, p.ToInt64))

            Marshal.WriteInt32(p, 200)
            Assert.Equal(0, tapi.lineGetTranslateCaps(False, 1, &H20001, p.ToInt64))
            Assert.Equal("My location", Host.Text(p, 48))
            Marshal.WriteInt32(p, 100)
            Assert.Equal(&H8000004D, tapi.lineGetTranslateCaps(False, 1, &H20001, p.ToInt64))

            Marshal.WriteInt32(p, 100)
            ' An address of 0201 comes back unchanged in both the dialable and the displayable
            ' strings.
            Assert.Equal(0, tapi.lineTranslateAddress(False, 1, 0, &H20001, "0201", 0, 0, p.ToInt64))
            Assert.Equal("0201", Host.Text(p, 12))
            Assert.Equal("0201", Host.Text(p, 20))
            Marshal.WriteInt32(p, 36)
            Assert.Equal(&H8000004D, tapi.lineTranslateAddress(False, 1, 0, &H20001, "0201", 0, 0, p.ToInt64))

            ' The first device's location: country 44, area 4420 less the country code, each ending
            ' with its zero in buffers full of X.
            Dim country As IntPtr = host.Alloc(16), city As IntPtr = host.Alloc(16)
            Marshal.WriteInt64(country, &H5858585858585858)
            Marshal.WriteInt64(city, &H5858585858585858)
            Assert.Equal(0, tapi.tapiGetLocationInfo(False, country.ToInt64, city.ToInt64))
            Assert.Equal("44", Marshal.PtrToStringAnsi(country))
            ' Reading ANSI stops at the first zero, so a missing terminator would let the X fill
            ' show up in the result.
            Assert.Equal("20", Marshal.PtrToStringAnsi(city))
        End Using
    End Sub
End Class
