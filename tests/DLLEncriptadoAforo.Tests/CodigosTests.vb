''' <summary>
''' Checks the four code formats by round trip: each test fills an object's public fields, encodes,
''' decodes into a fresh instance and compares every field. Each then feeds in malformed input and
''' compares the error text that comes back. Errors arrive as ordinary return strings, so the
''' assertions compare text. Boleto is also checked for balance encoding and for its
''' ASCII-to-decimal helpers, and Enc5Blocks for its dash-separated blocks.
''' </summary>
Public Class BoletoTests

    Private Function BoletoGeneral(ByVal Hora As String) As Boleto
        Dim b As New Boleto
        b.P1FecUltOper = New Date(2026, 12, 14)
        b.P1HoraUltOper = Hora
        b.P1Carr = 1234
        b.P1Tramo = 56
        b.P1ClaseVeh = 7
        b.P1Plaza = "321"
        Return b
    End Function

    <Fact>
    Public Sub EncriptarYDesEncriptarDevuelvenLosDatosGenerales()
        Dim Codigo As String = BoletoGeneral("13:45:27").Encriptar()
        ' The whole record packs into 18 characters, which the invalid-input test relies on when
        ' it cuts one off.
        Assert.Equal(18, Codigo.Length)

        Dim b As New Boleto
        Assert.Equal("OK", b.DesEncriptar(Codigo))
        Assert.Equal(New Date(2026, 12, 14), b.P1FecUltOper)
        Assert.Equal("13:45:27", b.P1HoraUltOper)
        Assert.Equal(1234S, b.P1Carr)
        Assert.Equal(56S, b.P1Tramo)
        Assert.Equal(7S, b.P1ClaseVeh)
        Assert.Equal("321", b.P1Plaza)
    End Sub

    <Fact>
    Public Sub EncriptarYDesEncriptarRechazanDatosInvalidos()
        Assert.Equal("Formato incorrecto en hora", BoletoGeneral("25:00:00").Encriptar())

        Dim Codigo As String = BoletoGeneral("13:45:27").Encriptar()
        ' A 17-character string is reported as a foreign code, not as a checksum failure.
        Assert.Equal("Error: CodigoForaneo", New Boleto().DesEncriptar(Mid(Codigo, 2)))
        ' El primer carácter guarda los 5 bits altos del ChkSum (siempre "G"): con "A" ya no corresponde.
        Assert.Equal("Error: CadInv", New Boleto().DesEncriptar("A" & Mid(Codigo, 2)))
    End Sub

    <Fact>
    Public Sub EncSaldosYDesEncSaldosDevuelvenLosSaldos()
        Dim b As New Boleto
        Dim Enc1 As String = "", Enc2 As String = ""
        b.P2FecHr = New Date(2026, 12, 14)
        b.P2TpoTaj = 5
        b.P2SaldoAnt = 150000
        b.P2SaldoNvo = 120000
        b.P2Pasadas = 12
        b.P2SCFecHr = New Date(2026, 11, 30)
        b.P2SCSaldoAnt = 80000
        b.P2SCSaldoNvo = 70000
        b.P2SCPasadas = 3
        Assert.Equal("OK", b.EncSaldos(Enc1, Enc2))
        Assert.Equal(18, Enc1.Length)
        Assert.Equal(18, Enc2.Length)

        Dim l As New Boleto
        Assert.Equal("OK", l.DesEncSaldos(Enc1, Enc2))
        Assert.Equal(New Date(2026, 12, 14), l.P2FecHr)
        Assert.Equal(5S, l.P2TpoTaj)
        Assert.Equal(150000, l.P2SaldoAnt)
        Assert.Equal(120000, l.P2SaldoNvo)
        Assert.Equal(12S, l.P2Pasadas)
        Assert.Equal(New Date(2026, 11, 30), l.P2SCFecHr)
        Assert.Equal(80000, l.P2SCSaldoAnt)
        Assert.Equal(70000, l.P2SCSaldoNvo)
        Assert.Equal(3S, l.P2SCPasadas)

        ' 150000 encodes fine, but 9900100 is too large for the previous-balance field, and
        ' EncSaldos reports that as its return text.
        b.P2SaldoAnt = 9900100
        Assert.Equal("Sobregiro de saldo ant.", b.EncSaldos(Enc1, Enc2))
    End Sub

    <Fact>
    Public Sub AsciiADecYDecAAscii()
        Dim b As New Boleto
        ' Each character becomes its decimal ASCII code: H 72, O 79, L 76, A 65.
        Assert.Equal("72797665", b.AsciiADec("HOLA"))
        Assert.Equal("HOLA", b.DecAAscii("72797665"))
        ' Lowercase codes reach three digits (o is 111, l is 108), yet the round trip still
        ' restores Hola.
        Assert.Equal("Hola", b.DecAAscii(b.AsciiADec("Hola")))
    End Sub

End Class

Public Class Enc5BlocksTests

    <Fact>
    Public Sub EncryptDevuelveCincoBloquesYLaLlave()
        Dim Llave As Integer
        Dim Codigo As String = New Enc5Blocks().Encrypt("12", "345", 98765, New Date(2026, 12, 14), "013045", Llave)
        ' The first four blocks depend only on the inputs, so they are matched literally; the
        ' fifth is three Base32-alphabet characters matched by pattern only, and Llave comes back
        ' ByRef within 1 to 35936.
        Assert.Matches("^AMAKP-OMA2-ANBM-ACYW5-[A-Z2-79]{3}$", Codigo)
        Assert.InRange(Llave, 1, 35936)

        ' The hour is passed as six digits; a colon form such as 13:45 yields an error string
        ' prefixed Error: Encrypt.
        Assert.StartsWith("Error: Encrypt.", New Enc5Blocks().Encrypt("12", "345", 98765, New Date(2026, 12, 14), "13:45", Llave))
    End Sub

    <Fact>
    Public Sub EncryptEnlaceOmiteElBloqueDeLlave()
        ' The same inputs give the same first four blocks as Encrypt above, without the final dash
        ' and three-character block.
        Assert.Equal("AMAKP-OMA2-ANBM-ACYW5", New Enc5Blocks().EncryptEnlace("12", "345", 98765, New Date(2026, 12, 14), "013045"))
    End Sub

End Class

Public Class EncriptQRTests

    Private Function QR(ByVal Hora As String) As EncriptQR
        Dim q As New EncriptQR
        q.P1FecUltOper = New Date(2026, 12, 14)
        q.P1HoraUltOper = Hora
        ' P1Tramo needs more than 32 bits, so the round trip shows wide fields come back intact.
        q.P1Carr = 123456
        q.P1Tramo = 12345678901
        q.P1Funcion = 150
        q.P1TpoUsr = 42
        q.P1ClaseVeh = 7
        q.P1Plaza = 321
        q.P1Valida = True
        Return q
    End Function

    <Fact>
    Public Sub EncriptaDGYDesEncriptaDGDevuelvenLosDatos()
        Dim Codigo As String = QR("13:45:27").EncriptaDG()
        ' Success is an OK prefix on 32 hex digits (16 bytes), which the caller strips with Mid
        ' before decoding.
        Assert.Matches("^OK[0-9A-F]{32}$", Codigo)

        Dim q As New EncriptQR
        Assert.Equal("OK", q.DesEncriptaDG(Mid(Codigo, 3)))
        Assert.Equal(New Date(2026, 12, 14), q.P1FecUltOper)
        Assert.Equal("13:45:27", q.P1HoraUltOper)
        Assert.Equal(123456, q.P1Carr)
        Assert.Equal(12345678901, q.P1Tramo)
        Assert.Equal(150, q.P1Funcion)
        Assert.Equal(42, q.P1TpoUsr)
        Assert.Equal(7, q.P1ClaseVeh)
        Assert.Equal(321, q.P1Plaza)
        Assert.True(q.P1Valida)
    End Sub

    <Fact>
    Public Sub EncriptaDGYDesEncriptaDGRechazanDatosInvalidos()
        Assert.Equal("Formato incorrecto en hora", QR("24:00:00").EncriptaDG())
        ' Sixteen hex digits, half of the 32 that EncriptaDG produces, are refused as malformed
        ' input.
        Assert.Equal("Cadena de entrada incorrecta", New EncriptQR().DesEncriptaDG("0123456789ABCDEF"))
    End Sub

End Class

Public Class Encripta2Tests

    ''' <summary>
    ''' Plaza is a parameter because the limit of 1000 is one of the rejected cases.
    ''' </summary>
    Private Function Datos(ByVal Hora As String, ByVal Plaza As Integer) As Encripta2
        Dim e As New Encripta2
        e.P1FecUltOper = New Date(2026, 12, 14)
        e.P1HoraUltOper = Hora
        e.P1Carr = 1234
        e.P1ClaseVeh = 7
        e.P1Plaza = Plaza
        Return e
    End Function

    <Fact>
    Public Sub EncriptaDGYDesEncriptaDGConservanElSegundo()
        Dim Codigo As String = Datos("13:45:27", 321).EncriptaDG()
        ' Pinned exact output: any change to field packing or order alters these 18 hex digits and
        ' fails here.
        Assert.Equal("761A134807505B6B03", Codigo)

        Dim e As New Encripta2
        Assert.Equal("OK", e.DesEncriptaDG(Codigo))
        Assert.Equal(New Date(2026, 12, 14), e.P1FecUltOper)
        Assert.Equal("13:45:27", e.P1HoraUltOper)
        Assert.Equal(1234, e.P1Carr)
        Assert.Equal(7, e.P1ClaseVeh)
        Assert.Equal(321, e.P1Plaza)
    End Sub

    <Fact>
    Public Sub EncriptaDGRechazaDatosInvalidos()
        Assert.Equal("La Plaza no puede ser mayor a 1000", Datos("13:45:27", 1001).EncriptaDG())
        Assert.Equal("Formato incorrecto en hora", Datos("13:45", 321).EncriptaDG())
    End Sub

End Class
