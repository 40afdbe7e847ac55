'''<summary>
''' DLL de calculo e interpretación de códigos de barra en 5 bloques.
'''</summary>
Public Class Enc5Blocks

    ''Cadena de elementos para la encriptación.
    Private Elementos() As String

    'Valor máximo soportado por el codificador.
    Private Const valMax As Integer = 1291467968
    'Valor mínimo soportado por el codificador.
    Private Const valMin As Short = 0


    ''' <summary>
    ''' Función privada para codificar caracteres.
    ''' </summary>
    ''' <param name="valor">Dato a Codificar</param>
    ''' <param name="longitud">Longitud Optima entregada.</param>
    ''' <returns>Dato Codificado</returns>
    ''' <remarks>Utiliza cadenas de caracteres en modo rescursivo.</remarks>

    Private Function Codifica(ByVal valor As Integer, Optional ByVal longitud As Short = 0) As String
        Dim temp, codigo As String
        temp = "" : codigo = ""

        ' Elementos is rebuilt on every call, including the recursive ones. It holds 33 symbols
        ' with A at index 0, so each symbol is one base-33 digit. The spaces left by splitting on
        ' commas are stripped before returning.
        Elementos = Split(" A, B, C, D, E, F, G, H, I, J, K, L, M, N, O, P, Q, R , S, T, U, V, W, X, Y, Z, 2, 3, 4, 5, 6, 7, 9", ",")

        ' The accepted range runs from 0 to valMax, which is 33^6 - 1, the largest value six
        ' base-33 digits can hold. Anything outside raises an error, which Encrypt and
        ' EncryptEnlace catch and return as error text.
        If Not (valor >= valMin And valor <= valMax) Then
            Err.Raise(Number:=vbObjectError + 22000)
        End If

        ' Each case picks the digit count by powers of 33 (33, 1089, 35937, 1185921, 39135393).
        ' The leading digit is the integer quotient, and the remainder is encoded recursively,
        ' padded to one digit fewer so inner zero digits survive as A. Example: 1089 gives
        ' quotient 1 (B) and remainder 0 padded to AA, so BAA.
        Select Case valor
            Case Is < 33
                codigo = Elementos(valor)
            Case Is < 1089
                ' Example: 34 Mod 33 = 1 encodes as B, and Int(34 / 33) = 1 is also B, giving BB.
                temp = Codifica(valor Mod 33, 1)
                codigo = Elementos(Int(valor / 33))
                codigo = codigo + temp
            Case Is < 35937
                temp = Codifica(valor Mod 1089, 2)
                codigo = Elementos(Int(valor / 1089))
                codigo = codigo + temp
            Case Is < 1185921
                temp = Codifica(valor Mod 35937, 3)
                codigo = Elementos(Int(valor / 35937))
                codigo = codigo + temp
            Case Is < 39135393
                temp = Codifica(valor Mod 1185921, 4)
                codigo = Elementos(Int(valor / 1185921))
                codigo = codigo + temp
            Case Is < valMax
                temp = Codifica(valor Mod 39135393, 5)
                codigo = Elementos(Int(valor / 39135393))
                codigo = codigo + temp
        End Select

        ' Left-padding with A, the zero digit, keeps the value. Right then keeps the last longitud
        ' symbols, so 5 with longitud 2 becomes AAF and then AF. A code longer than longitud loses
        ' its leading symbols.
        If longitud > 0 Then
            Return Right(New String("A", longitud) + Replace(codigo, " ", ""), longitud)
        Else
            Return Replace(codigo, " ", "")
        End If

    End Function


    ''' <summary>
    ''' Codificador de valores
    ''' </summary>
    ''' <param name="CveCas">Clave de Casseta</param>
    ''' <param name="IdCarril">Identificador de Carril</param>
    ''' <param name="Folio">Folio</param>
    ''' <param name="Fecha">Fecha de pase</param>
    ''' <param name="Hora">Hora de Pase</param>
    ''' <param name="Llave">Llave Generada</param>
    ''' <returns>Código Encriptado en 5bloques (25 caracteres)</returns>
    Public Function Encrypt(ByVal CveCas As String, ByVal IdCarril As String, ByVal Folio As Integer, _
                ByVal Fecha As Date, ByVal Hora As String, ByRef Llave As Integer) As String

        Dim sDia, sMes, sAno, sHor, sMin, sCodigo, sError As String
        Dim iNum As Integer

        Try
            ' Day and month are padded to two digits and the year is cut to its last two, so 2024
            ' gives 24. Each piece is turned back into a number with CLng before encoding.
            sDia = Fecha.Day.ToString.PadLeft(2, "0")
            sMes = Fecha.Month.ToString.PadLeft(2, "0")
            sAno = Mid(Fecha.Year.ToString, 3, 2)
            ' Hora is split into its first three characters and the three after them. Each piece
            ' must convert with CLng, otherwise the Catch returns the error text.
            sHor = Mid(Hora, 1, 3)
            sMin = Mid(Hora, 4, 3)
            ' Rnd lies in [0,1), so iNum runs from 1 to 35936, the largest value three base-33
            ' symbols hold. The same number is handed back to the caller through Llave.
            iNum = Int((35936 * Rnd()) + 1) 'Numero generado al azar.
            Llave = iNum

            ' Block one: CveCas in 2 symbols (0 to 1088) and IdCarril in 3 symbols (0 to 35936), 5
            ' characters in all.
            sCodigo = Me.Codifica(CLng(CveCas), 2)
            sCodigo += Me.Codifica(CLng(IdCarril), 3)

            ' Block two: day, month and two-digit year in 1 + 1 + 2 symbols. One symbol covers 0
            ' to 32, enough for any day or month.
            sCodigo = sCodigo + "-" + Me.Codifica(CLng(sDia), 1)
            sCodigo += Me.Codifica(CLng(sMes), 1)
            sCodigo += Me.Codifica(CLng(sAno), 2)

            ' Block three: the two Hora pieces in 2 symbols each.
            sCodigo = sCodigo + "-" + Me.Codifica(CLng(sHor), 2)
            sCodigo += Me.Codifica(CLng(sMin), 2)

            ' Block four is Folio in 5 symbols (0 to 39135392), and block five is the random key.
            ' That gives 21 symbols plus four dashes, 25 characters.
            sCodigo = sCodigo + "-" + Me.Codifica(Folio, 5)

            sCodigo = sCodigo + "-" + Me.Codifica(iNum, 3)

        Catch exp As Exception

            ' Any failure, including the range error from Codifica, comes back as text starting
            ' with "Error: Encrypt." instead of a code, so callers must inspect the returned
            ' string.
            sError = "Error: Encrypt. " + exp.Source + " - " + exp.Message
            Return sError

        End Try

        Return sCodigo

    End Function


    ''' <summary>
    ''' Builds the same four blocks as Encrypt but without the random key block and without a Llave
    ''' output. The result is 21 characters, and identical input always yields the identical code.
    ''' </summary>
    Public Function EncryptEnlace(ByVal CveCas As String, ByVal IdCarril As String, ByVal Folio As Integer, _
                ByVal Fecha As Date, ByVal Hora As String) As String

        Dim sDia, sMes, sAno, sHor, sMin, sCodigo, sError As String

        Try
            sDia = Fecha.Day.ToString.PadLeft(2, "0")
            sMes = Fecha.Month.ToString.PadLeft(2, "0")
            sAno = Mid(Fecha.Year.ToString, 3, 2)
            sHor = Mid(Hora, 1, 3)
            sMin = Mid(Hora, 4, 3)

            sCodigo = Me.Codifica(CLng(CveCas), 2)
            sCodigo += Me.Codifica(CLng(IdCarril), 3)

            sCodigo = sCodigo + "-" + Me.Codifica(CLng(sDia), 1)
            sCodigo += Me.Codifica(CLng(sMes), 1)
            sCodigo += Me.Codifica(CLng(sAno), 2)

            sCodigo = sCodigo + "-" + Me.Codifica(CLng(sHor), 2)
            sCodigo += Me.Codifica(CLng(sMin), 2)

            sCodigo = sCodigo + "-" + Me.Codifica(Folio, 5)

        Catch exp As Exception

            ' Errors carry the same "Error: Encrypt." prefix as Encrypt, so the two methods cannot
            ' be told apart by their error text.
            sError = "Error: Encrypt. " + exp.Source + " - " + exp.Message
            Return sError

        End Try

        Return sCodigo

    End Function

End Class
