''' <summary>
''' Ejemplo de uso: codifica un boleto y lo lee de vuelta, luego escribe y lee una tarjeta Mifare
''' en el lector del puerto 1 (aquí, el sustituto de stubs/).
''' </summary>
Module Ejemplo

    Sub Main()
        Dim Bol As New Boleto
        Bol.P1FecUltOper = New Date(2026, 12, 14)
        Bol.P1HoraUltOper = "13:45:27"
        Bol.P1Carr = 1234
        Bol.P1Tramo = 56
        Bol.P1ClaseVeh = 7
        Bol.P1Plaza = "321"
        Dim Codigo As String = Bol.Encriptar()
        Console.WriteLine("Boleto: " & Codigo)

        Dim Leido As New Boleto
        Console.WriteLine("DesEncriptar: " & Leido.DesEncriptar(Codigo) & " " & Leido.P1FecUltOper.ToString("dd/MM/yyyy") & " " &
                          Leido.P1HoraUltOper & ", carril " & Leido.P1Carr & ", tramo " & Leido.P1Tramo &
                          ", clase " & Leido.P1ClaseVeh & ", plaza " & Leido.P1Plaza)

        Dim Lector As New IBDual
        Console.WriteLine("AbrePto: " & Lector.AbrePto(1))
        Console.WriteLine("SolicitaUID: " & Lector.SolicitaUID())
        Console.WriteLine("EscribeTarjeta: " & Lector.EscribeTarjeta(True, "FFFFFFFFFFFF", 4, "00112233445566778899AABBCCDDEEFF", False))
        Console.WriteLine("LeeTarjeta: " & Lector.LeeTarjeta(True, "FFFFFFFFFFFF", 4, False))
        Console.WriteLine("CierraPto: " & Lector.CierraPto())
    End Sub

End Module
