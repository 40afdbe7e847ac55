''' <summary>
''' Pruebas de IBDual sobre el sustituto del lector (stubs/MasterRD.c). El lector es uno solo, por
''' eso todas van en esta clase, que xunit no corre en paralelo.
''' </summary>
Public Class LectorTests

    ' Fija las tarjetas presentes en el campo del lector sustituto.
    Private Declare Function stub_field Lib "MasterRD.dll" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal uids As String) As Integer
    ' Últimos valores que el lector sustituto recibió de rf_beep y de rf_light.
    Private Declare Function stub_last_beep Lib "MasterRD.dll" () As Integer
    Private Declare Function stub_last_light Lib "MasterRD.dll" () As Integer

    ''' <summary>
    ''' Twelve hex digits form the six-byte Mifare key, and Datos is 32 hex digits, exactly one
    ''' 16-byte block.
    ''' </summary>
    Private Const Llave As String = "FFFFFFFFFFFF"
    Private Const Datos As String = "00112233445566778899AABBCCDDEEFF"
    ''' <summary>
    ''' Every call reaches the single stub lector, whose state lives in the native library, so data
    ''' written in one step is read back in the next.
    ''' </summary>
    Private ReadOnly Lector As New IBDual

    ''' <summary>
    ''' Sets the comma-separated UIDs the stub reports, where 0 means accepted, then opens port 1.
    ''' </summary>
    Private Sub Campo(ByVal Uids As String)
        Assert.Equal(0, stub_field(Uids))
        Assert.Equal("OK", Lector.AbrePto(1))
    End Sub

    <Fact>
    Public Sub AbrePtoYCierraPto()
        Assert.Equal("Puerto Inválido", Lector.AbrePto(0))
        ' Only port 1 answers in the stub: 0 is refused as invalid and 2 fails to open.
        Assert.Equal("Error", Lector.AbrePto(2))
        Assert.Equal("OK", Lector.AbrePto(1))
        Assert.Equal("OK", Lector.CierraPto())
    End Sub

    <Fact>
    Public Sub SolicitaUID()
        Campo("1A2B3C4D")
        Assert.Equal("OK1A2B3C4D", Lector.SolicitaUID())
        ' An empty field and a field with two cards each give their own error text instead of a
        ' UID.
        Campo("")
        Assert.Equal("Error en solicitud", Lector.SolicitaUID())
        Campo("1A2B3C4D,11223344")
        Assert.Equal("Error por varias tarjetas", Lector.SolicitaUID())
    End Sub

    <Fact>
    Public Sub EscribeTarjetaYLeeTarjetaMifare()
        Campo("1A2B3C4D")
        Lector.SolicitaUID()
        Assert.Equal("OK", Lector.EscribeTarjeta(True, Llave, 4, Datos, False))
        Assert.Equal("OK" & Datos, Lector.LeeTarjeta(True, Llave, 4, False))
        Assert.Equal("OK" & Datos, Lector.LeeTarjeta(False, Llave, 4, False))
        Assert.Equal("Error de autenticacion", Lector.LeeTarjeta(True, "000000000000", 4, False))
        ' A ten-digit key is only five bytes and is refused for its length.
        Assert.Equal("Error en longitud de llave", Lector.LeeTarjeta(True, "FFFFFFFFFF", 4, False))
    End Sub

    <Fact>
    Public Sub BeepYLed()
        Campo("1A2B3C4D")
        Lector.Beep(30)
        Lector.Led(2)
        ' The stub records the last rf_beep and rf_light values, showing that Beep and Led pass 30
        ' and 2 through unchanged.
        Assert.Equal(30, stub_last_beep())
        Assert.Equal(2, stub_last_light())
    End Sub

    <Fact>
    Public Sub SolicitaUIDNFCYGrabaPg56789NFC()
        Dim Cadena As String = "0123456789ABCDEF0123456789ABCDEF4567"
        Campo("04A1B2C3D4E5F6")
        Assert.Equal("OK04A1B2C3D4E5F6", Lector.SolicitaUIDNFC())
        Assert.Equal("OK", Lector.GrabaPg56789NFC(Cadena))
        ' Cadena is 36 hex digits, 18 bytes over NFC pages of 4 bytes each; reading from page 5
        ' returns 16 bytes (pages 5 to 8), which are the first 32 digits.
        Assert.Equal("OK" & Mid(Cadena, 1, 32), Lector.LeeTarjeta(True, Llave, 5, True))
        ' Page 9 holds the last two bytes, 4567, padded with 0000 to a full page; only that prefix
        ' is checked.
        Assert.StartsWith("OK" & Mid(Cadena, 33, 4) & "0000", Lector.LeeTarjeta(True, Llave, 9, True))
    End Sub

    <Fact>
    Public Sub GrabaPg45EntYGrabaPg8910Saldos()
        Dim Cadena As String = Datos & Datos & "12345678"
        Campo("1A2B3C4D")
        Lector.SolicitaUID()
        Assert.Equal("OK", Lector.GrabaPg45Ent(Mid(Cadena, 1, 40), Llave))
        Assert.Equal("OK" & Datos, Lector.LeeTarjeta(True, Llave, 4, False))
        ' Block 5 gets the 8 digits after the first 32, followed by 24 more; the pattern only
        ' checks that those are decimal digits.
        Assert.Matches("^OK00112233[0-9]{24}$", Lector.LeeTarjeta(True, Llave, 5, False))

        Assert.Equal("OK", Lector.GrabaPg8910Saldos(Cadena, Llave))
        Assert.Equal("OK" & Datos, Lector.LeeTarjeta(True, Llave, 8, False))
        Assert.Equal("OK" & Datos, Lector.LeeTarjeta(True, Llave, 9, False))
        ' The same split applies to blocks 8 to 10: 64 digits fill blocks 8 and 9, and the last 8
        ' start block 10.
        Assert.Matches("^OK12345678[0-9]{24}$", Lector.LeeTarjeta(True, Llave, 10, False))

        ' A key other than the one the blocks were written with makes both writes fail.
        Assert.Equal("Error de Lectura/Escritura", Lector.GrabaPg45Ent(Cadena, "000000000000"))
        Assert.Equal("Error de Lectura/Escritura", Lector.GrabaPg8910Saldos(Cadena, "000000000000"))
    End Sub

    <Fact>
    Public Sub EtiquetasISO15693()
        Dim UID As String = "E0040150A1B2C3D4"
        Dim Num As Short, Lista As String = ""
        Campo(UID)
        Assert.True(Lector.IB_SET_ISO_15693())
        Assert.Equal("OK" & UID, Lector.IB_ISO_15693_Inventory())
        ' Num and Lista are ByRef outputs: the tag count and the UIDs joined by commas.
        Assert.True(Lector.IB_ISO_15693_SeveralInventorys(Num, Lista))
        Assert.Equal(1, Num)
        Assert.Equal(UID, Lista)
        Assert.True(Lector.IB_ISO_15693_WriteBlock(UID, 3, "A1B2C3D4"))
        Assert.Equal("A1B2C3D4", Lector.IB_ISO_15693_ReadBlock(UID, 3))
        ' A UID that is not in the field makes the write return False and the read return Error.
        Assert.False(Lector.IB_ISO_15693_WriteBlock("E004015099999999", 3, "A1B2C3D4"))
        Assert.Equal("Error", Lector.IB_ISO_15693_ReadBlock("E004015099999999", 3))

        Campo(UID & ",E004015011111111,E004015022222222")
        Assert.True(Lector.IB_SET_ISO_15693())
        ' With three tags the single inventory fails, while the several-tag call lists all three
        ' in field order.
        Assert.Equal("Error: Fallo desconocido", Lector.IB_ISO_15693_Inventory())
        Assert.True(Lector.IB_ISO_15693_SeveralInventorys(Num, Lista))
        Assert.Equal(3, Num)
        Assert.Equal(UID & ",E004015011111111,E004015022222222", Lista)
    End Sub

End Class
