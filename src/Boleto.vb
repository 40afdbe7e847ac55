''' <summary>
''' Packs the general fields (date, hour, Carr, Tramo, Clase, Plaza) into one code through Encriptar
''' and reads such a code back through DesEncriptar, while EncSaldos and DesEncSaldos do the same
''' for the card fields and the SC fields as a pair of codes. Each encoder writes every value as
''' fixed-width binary text via DecABin and joins the values in a set order. It then prefixes an
''' 8-bit checksum from CalcChkSum, appends random bits to reach 88 bits, cuts them into 11 bytes
''' and passes those to Enc32.ToBase32String. Each decoder slices the bits back at the same offsets.
''' The instance fields are the shared state: properties set them before encoding, and a decoder
''' overwrites them so they can be read afterwards. Errors come back as message text in the same
''' String result, and AsciiADec with DecAAscii form a separate pair that turns text into decimal
''' character codes and back.
''' </summary>
Public Class Boleto
#Region "Propiedades"
    'Informacion General -----------------
    Private mClase As Int16            'Clase       (10 bits)
    Private mCarr As Int16             'Carrill     (14 bits)
    ''' <summary>
    ''' Only the date part is encoded. Encriptar keeps the last two year digits, and DesEncriptar
    ''' rebuilds the year as 2000 plus them, so the century is never stored.
    ''' </summary>
    Private mFecUlt As Date 'Fec Fund     (16 bits)
    ''' <summary>
    ''' Must be eight characters in HH:MM:SS form; Encriptar reads two digits at positions 1, 4 and
    ''' 7.
    ''' </summary>
    Private mHoraUlt As String        'Hora Fund   (17 bits)
    ''' <summary>
    ''' Held as text but must parse as a whole number no larger than 1000, because it is packed into
    ''' 10 bits. DesEncriptar writes it back without leading zeros, so "007" returns as "7".
    ''' </summary>
    Private mPlaza As String          'Plaza Fund  (10 bits)
    Private mTramo As Int16            'Tramo Fund  (10 bits)

    'Informacion Tarjeta -----------------
    Private mTpoTarj As Int16          'Tpo Tarjeta (7 bits)
    Private mSaldoAnt As Int32         'Saldo Ant   (24 bits)
    Private mSaldoNvo As Int32         'Saldo Nvo   (24 bits)
    Private mPasadas As Int16          'No Pasadas  (7 bits)
    ''' <summary>
    ''' Only the date part goes into the first code of EncSaldos, with the year in 6 bits.
    ''' DesEncSaldos sets it back with a midnight time.
    ''' </summary>
    Private mFecHr As Date             'Fec Hr Op   (15 bits)

    'SC
    Private mSCSaldoAnt As Int32
    ''' <summary>
    ''' The SC fields form the second code, which EncSaldos returns through Enc2 and DesEncSaldos
    ''' reads from peLect2; this group has no card type.
    ''' </summary>
    Private mSCSaldoNvo As Int32
    Private mSCPasadas As Int16
    Private mSCFecHr As Date

#End Region

#Region "Metodos Publicos"

    ''' <summary>
    ''' The P1 properties feed Encriptar and are refilled by DesEncriptar; the P2 properties feed
    ''' EncSaldos and are refilled by DesEncSaldos.
    ''' </summary>
    Public Property P1FecUltOper() As Date
        Get
            Return mFecUlt
        End Get
        Set(ByVal Value As Date)
            mFecUlt = Value
        End Set
    End Property
    Public Property P1Carr() As Int16
        Get
            Return mCarr
        End Get
        Set(ByVal Value As Int16)
            mCarr = Value
        End Set
    End Property
    Public Property P1ClaseVeh() As Int16
        Get
            Return mClase
        End Get
        Set(ByVal Value As Int16)
            mClase = Value
        End Set
    End Property
    Public Property P1Plaza() As String
        Get
            Return mPlaza
        End Get
        Set(ByVal Value As String)
            mPlaza = Value
        End Set
    End Property
    Public Property P1HoraUltOper() As String
        Get
            Return mHoraUlt
        End Get
        Set(ByVal Value As String)
            mHoraUlt = Value
        End Set
    End Property
    Public Property P1Tramo() As Int16
        Get
            Return mTramo
        End Get
        Set(ByVal Value As Int16)
            mTramo = Value
        End Set
    End Property
    Public Property P2TpoTaj() As Int16
        Get
            Return mTpoTarj
        End Get
        Set(ByVal Value As Int16)
            mTpoTarj = Value
        End Set
    End Property
    Public Property P2SaldoAnt() As Int32
        Get
            Return mSaldoAnt
        End Get
        Set(ByVal Value As Int32)
            mSaldoAnt = Value
        End Set
    End Property
    Public Property P2SaldoNvo() As Int32
        Get
            Return mSaldoNvo
        End Get
        Set(ByVal Value As Int32)
            mSaldoNvo = Value
        End Set
    End Property
    Public Property P2Pasadas() As Int16
        Get
            Return mPasadas
        End Get
        Set(ByVal Value As Int16)
            mPasadas = Value
        End Set
    End Property
    Public Property P2FecHr() As Date
        Get
            Return mFecHr
        End Get
        Set(ByVal Value As Date)
            mFecHr = Value
        End Set
    End Property
    Public Property P2SCSaldoAnt() As Int32
        Get
            Return mSCSaldoAnt
        End Get
        Set(ByVal Value As Int32)
            mSCSaldoAnt = Value
        End Set
    End Property
    Public Property P2SCSaldoNvo() As Int32
        Get
            Return mSCSaldoNvo
        End Get
        Set(ByVal Value As Int32)
            mSCSaldoNvo = Value
        End Set
    End Property
    Public Property P2SCPasadas() As Int16
        Get
            Return mSCPasadas
        End Get
        Set(ByVal Value As Int16)
            mSCPasadas = Value
        End Set
    End Property
    Public Property P2SCFecHr() As Date
        Get
            Return mSCFecHr
        End Get
        Set(ByVal Value As Date)
            mSCFecHr = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns either the encoded text or one of the messages below in the same String, so a caller
    ''' must tell them apart by content. The Catch keeps exceptions from escaping.
    ''' </summary>
    Public Function Encriptar() As String
        Dim Info As String   'Variable de Info Original
        Dim EncInfo As String   'Variable de Info Encriptada
        Dim IntEncInfo(10) As Int16
        Dim Matriz32() As Byte
        Dim AnoBin, MesBin, DiaBin, ClaseBin, CarrBin, TmBin, HrBin, MinBin, SegBin, PlBin As String
        Dim ChkSum, ChkSumInfo, Aleat As String
        Dim Contador, i, Pos, ValorDecimal As Int16

        Info = ""

        Try

            ' Only the last two year digits are kept, in 7 bits. For example, 2024 gives "24",
            ' packed as 0011000.
            If mFecUlt > DateSerial(2099, 12, 31) Then
                Return "El año no puede ser mayor al 2099"
            Else
                AnoBin = DecABin(CLng(Mid(mFecUlt.Year.ToString, 3, 2)), 7)
            End If
            MesBin = DecABin(mFecUlt.Month, 4)
            DiaBin = DecABin(mFecUlt.Day, 5)

            'Validar Hora Operacion
            If Len(mHoraUlt) <> 8 Then
                Return "Formato incorrecto en hora"
            Else
                ' The parts are converted before the range check below. A non-numeric part makes
                ' CInt throw, and the Catch then returns the general error text.
                HrBin = DecABin(CInt(Mid(mHoraUlt, 1, 2)), 5)
                MinBin = DecABin(CInt(Mid(mHoraUlt, 4, 2)), 6)
                SegBin = DecABin(CInt(Mid(mHoraUlt, 7, 2)), 6)

                'Validar Contenido de la Hora
                If CInt(Mid(mHoraUlt, 1, 2)) > 23 Or CInt(Mid(mHoraUlt, 4, 2)) > 59 Or CInt(Mid(mHoraUlt, 7, 2)) > 59 Then
                    Return "Formato incorrecto en hora"
                End If
            End If

            ' Each range check keeps a value inside its bit width, because DecABin pads but never
            ' truncates. For example, 9999 fits Carr's 14 bits (top 16383), whereas an oversized
            ' value would lengthen the string and shift every later field.
            If mCarr > 9999 Then
                Return "El No. de Carril no puede ser mayor a 9999"
            End If
            CarrBin = DecABin(mCarr, 14)

            If mTramo > 999 Then
                Return "El tramo no pueden ser mayor a 9999"
            End If
            TmBin = DecABin(mTramo, 10)

            If mClase > 999 Then
                Return "La clase no puede ser mayor a 999"
            End If
            ClaseBin = DecABin(mClase, 10)

            ' CInt throws on non-numeric Plaza text, which ends in the Catch.
            If CInt(mPlaza) > 1000 Then
                Return "La Plaza no puede ser mayor a 1000"
            Else
                PlBin = DecABin(CLng(mPlaza), 10)
            End If

            ' Order and widths must match the slices in DesEncriptar: day 5, month 4, Tramo 10,
            ' year 7, Carr 14, minute 6, Clase 10, Plaza 10, hour 5 and second 6, which totals 77
            ' bits.
            Info = DiaBin & MesBin & TmBin & AnoBin & CarrBin & MinBin & ClaseBin & PlBin & HrBin & SegBin

            ' Info holds only '0' and '1' characters (hex 30 and 31). The XOR of these 77
            ' characters is therefore hex 30 when the count of ones is even and hex 31 when it is
            ' odd.
            ChkSum = CalcChkSum(Info)
            ValorDecimal = Long.Parse(ChkSum, Globalization.NumberStyles.HexNumber)
            ChkSumInfo = DecABin(ValorDecimal, 8)
            ' Aleatorio(1, 7) yields 1 to 6, which fits 3 bits and brings the total to 8 + 77 + 3
            ' = 88 bits, exactly 11 bytes. The decoder ignores these bits.
            Aleat = DecABin(Aleatorio(1, 7), 3)
            Info = ChkSumInfo & Info & Aleat

            Contador = 1
            Pos = 0
            ' Cuts the 88-character bit string into 11 groups of eight, left to right, each read
            ' as a base-2 value from 0 to 255.
            For i = 0 To 10
                IntEncInfo(Pos) = Convert.ToInt64(Mid(Info, Contador, 8), 2)
                Contador = Contador + 8
                Pos = Pos + 1
            Next

            ' Each value is at most 255, so CByte cannot overflow here.
            Matriz32 = New Byte() {CByte(IntEncInfo(0)), CByte(IntEncInfo(1)), CByte(IntEncInfo(2)), _
                              CByte(IntEncInfo(3)), CByte(IntEncInfo(4)), CByte(IntEncInfo(5)), _
                              CByte(IntEncInfo(6)), CByte(IntEncInfo(7)), CByte(IntEncInfo(8)), _
                              CByte(IntEncInfo(9)), CByte(IntEncInfo(10))}
            EncInfo = Enc32.ToBase32String(Matriz32, False)

        Catch ex As Exception
            Return "Error en datos generales proporcionados"
        End Try

        Return EncInfo

    End Function

    ''' <summary>
    ''' Pads with leading zeros to the given width but never cuts. For example, 5 with width 4 gives
    ''' 0101, while 20 with width 4 gives the five characters 10100.
    ''' </summary>
    Protected Function DecABin(ByVal peNum As Long, ByVal pePadLeft As Int16) As String
        Return Convert.ToString(peNum, 2).PadLeft(pePadLeft, "0")
    End Function

    ''' <summary>
    ''' Reads a string of '0' and '1' characters as a base-2 number; Convert throws on an empty
    ''' string or any other character.
    ''' </summary>
    Protected Function BinADec(ByVal peBin As String) As Long
        Return Convert.ToInt64(peBin, 2)
    End Function

    ''' <summary>
    ''' Random.Next excludes Max, so the result runs from Min to Max minus 1. The Static generator
    ''' is created once per instance and reused on later calls.
    ''' </summary>
    Protected Function Aleatorio(ByVal Min As Int16, ByVal Max As Int16) As Int16
        Static Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function

    ''' <summary>
    ''' On success it overwrites mFecUlt, mTramo, mCarr, mClase, mPlaza and mHoraUlt and returns
    ''' "OK". Fields assigned before a failing step keep their new values.
    ''' </summary>
    Public Function DesEncriptar(ByVal peLectura As String) As String

        ' Eleven bytes are 88 bits, and at 5 bits per base-32 character that rounds up to 18
        ' characters, so any other length is refused before decoding.
        If Len(peLectura) <> 18 Then
            Return "Error: CodigoForaneo"
        End If

        'Declaro Variables..........................
        Dim tmpQuitaChkSum As String
        Dim ChkSum, ChkSumCalc As String
        Dim caInfoBin, dlDiaBin, dlAnoBin, dlTmBin, dlClaseBin As String
        Dim dlMesBin, dlCarrBin, dlMinBin, dlPlBin As String
        Dim Fec1, Fec2 As Date
        Dim Matriz32() As Byte
        Dim EntChkSum As Int16
        Dim dlHrBin, dlSegBin As String

        Try

            caInfoBin = ""

            'Convertimos de Baae 32 a Decimal
            Matriz32 = Enc32.FromBase32String(peLectura)

            'Convertimos el decimal a binario
            For i As Int16 = 0 To 10
                ' Pads each byte to eight characters so the bit offsets below stay fixed.
                caInfoBin = caInfoBin & Convert.ToString(Matriz32(i), 2).PadLeft(8, "0"c)
            Next

            'ChkSum
            EntChkSum = Convert.ToInt16(Mid(caInfoBin, 1, 8), 2)

            ' Formats the stored byte as two uppercase hex digits to match CalcChkSum; for
            ' example, 49 becomes "31".
            ChkSum = EntChkSum.ToString("X").PadLeft(2, "0"c)

            'Quitamos el ChksSum
            tmpQuitaChkSum = Mid(caInfoBin, 9, 77)

            'Verificamos Chksum
            ChkSumCalc = CalcChkSum(tmpQuitaChkSum)

            ' Bits 9 to 85 are the 77 data bits, and the last three random bits stay out of both
            ' the checksum and the fields. A mismatch returns before any field changes.
            If ChkSum <> ChkSumCalc Then
                Return "Error: CadInv"
            End If

            'Obtenemos los valores de las variables binarios
            dlDiaBin = Mid(tmpQuitaChkSum, 1, 5)
            dlMesBin = Mid(tmpQuitaChkSum, 6, 4)
            dlTmBin = Mid(tmpQuitaChkSum, 10, 10)
            dlAnoBin = Mid(tmpQuitaChkSum, 20, 7)
            ' Carr starts at 27 because day, month, Tramo and year take 5 + 4 + 10 + 7 = 26 bits
            ' before it.
            dlCarrBin = Mid(tmpQuitaChkSum, 27, 14)
            dlMinBin = Mid(tmpQuitaChkSum, 41, 6)
            dlClaseBin = Mid(tmpQuitaChkSum, 47, 10)
            dlPlBin = Mid(tmpQuitaChkSum, 57, 10)

            dlHrBin = Mid(tmpQuitaChkSum, 67, 5)
            dlSegBin = Mid(tmpQuitaChkSum, 72, 6)

            ' New Date throws on a month of 0 or above 12, or on a day past the month's end, and
            ' the Catch returns "Error". The year is always 2000 plus the stored two digits.
            Fec1 = New Date(2000 + Me.BinADec(dlAnoBin), Me.BinADec(dlMesBin), Me.BinADec(dlDiaBin))
            mFecUlt = Fec1

            mTramo = Me.BinADec(dlTmBin)
            mCarr = Me.BinADec(dlCarrBin)
            mClase = Me.BinADec(dlClaseBin)
            mPlaza = Me.BinADec(dlPlBin).ToString()

            ' The fixed date only lets the Date constructor reject an hour above 23 or a minute or
            ' second above 59 before mHoraUlt is rebuilt as HH:MM:SS.
            Fec2 = New Date(2001, 1, 1, Me.BinADec(dlHrBin), Me.BinADec(dlMinBin), Me.BinADec(dlSegBin))
            mHoraUlt = Fec2.Hour.ToString().PadLeft(2, "0"c) + ":" + _
                         Fec2.Minute.ToString().PadLeft(2, "0"c) + ":" + _
                         Fec2.Second.ToString().PadLeft(2, "0"c)

        Catch ex As Exception
            Return "Error"
        End Try

        Return "OK"

    End Function

    ''' <summary>
    ''' XORs the character codes of dato into one byte and returns the result as two uppercase hex
    ''' digits; empty input gives "00".
    ''' </summary>
    Private Function CalcChkSum(ByVal dato As String) As String
        If Len(dato) = 0 Then
            Return "00"
        End If

        Dim J As Integer
        Dim CheckSum As Byte
        Dim strNok As String

        For J = 1 To Len(dato)
            CheckSum = CheckSum Xor Asc(Mid(dato, J, 1))
        Next

        ' Hex gives no leading zero, so "00" is prefixed and the last two characters are kept. For
        ' example, 0 gives "000" and then "00", and hex 31 gives "0031" and then "31".
        strNok = "00" + Hex(CheckSum)

        Return Right(strNok, 2)

    End Function

    ''' <summary>
    ''' Writes each character's code in decimal with no separator, using widths that DecAAscii can
    ''' undo. For example, "A" gives 65, a tab gives 009 and "d" gives 100, so "Ad" becomes 65100.
    ''' </summary>
    Public Function AsciiADec(ByVal cadena As String) As String

        Dim caAscii As Int16
        Dim rt As String

        rt = ""

        For caAscii = 1 To Len(cadena)
            ' Los códigos menores a 32 y los mayores a 99 ocupan tres dígitos, los demás dos.
            Dim Codigo As Integer = Asc(Mid(cadena, caAscii, 1))
            rt = rt & Codigo.ToString().PadLeft(IIf(Codigo < 32, 3, 2), "0"c)
        Next

        Return rt

    End Function

    ''' <summary>
    ''' Two-digit codes always lie between 32 and 99, while three-digit codes start with a pair
    ''' below 32 (00 to 03, or 10 to 25), so the first two digits decide the width. For example,
    ''' "65100" reads 65 as "A", then sees 10 &lt; 32 and reads 100 as "d".
    ''' </summary>
    Public Function DecAAscii(ByVal cadena As String) As String

        Dim caDec As Int16
        Dim rt As String

        rt = ""

        For caDec = 1 To Len(cadena)
            ' Un par menor a 32 es el inicio de un código de tres dígitos.
            Dim Digitos As Integer = IIf(CInt(Mid(cadena, caDec, 2)) < 32, 3, 2)
            rt = rt & Chr(CInt(Mid(cadena, caDec, Digitos)))
            ' Skips the rest of the code just read, and Next then adds one more, so caDec lands on
            ' the next code's first digit.
            caDec = caDec + Digitos - 1
        Next

        Return rt

    End Function

    ''' <summary>
    ''' Builds two codes the way Encriptar does, the card fields into Enc1 and the SC fields into
    ''' Enc2, and returns "OK" or an error text. Enc1 is already assigned when an SC check fails, so
    ''' the return value must be checked before either code is used.
    ''' </summary>
    Public Function EncSaldos(ByRef Enc1 As String, ByRef Enc2 As String) As String

        Dim IntEncInfo(10) As Int16
        Dim InfoCla As String
        Dim AnoBin, DiaBin, SaldoAntBin, SaldoNvoBin, MesBin, TpoTarjBin, PasadasBin As String
        Dim ChkSum, ChkSumInfo, PreAle, AleInfo As String
        Dim Contador, Pos As Int16
        Dim Matriz32() As Byte
        Dim Matriz32SC() As Byte
        Dim EntChkSum, Contador1 As Int16
        Dim InfoCliSC, AnoBinSC, MesBinSC, DiaBinSC, SaldoAntBinSC, SaldoNvoBinSC, PasadasBinSC As String

        InfoCla = ""

        Try
            ' The year keeps two digits in 6 bits, whose top value is 63, hence the 2063 limit.
            If mFecHr > DateSerial(2063, 12, 31) Then
                Return "El año no puede ser mayor al 2063"
            Else
                AnoBin = DecABin(CLng(Mid(mFecHr.Year.ToString, 3, 2)), 6)
            End If

            MesBin = DecABin(mFecHr.Month, 4)
            DiaBin = DecABin(mFecHr.Day, 5)

            'Informacion Tarjeta
            If mTpoTarj > 99 Then
                Return "Tpo. Tarj. inválida."
            Else
                TpoTarjBin = DecABin(mTpoTarj, 7)
            End If

            ' 9900099 stays below the 24-bit top of 16777215.
            If mSaldoAnt > 9900099 Then
                Return "Sobregiro de saldo ant."
            Else
                SaldoAntBin = DecABin(mSaldoAnt, 24)
            End If

            If mSaldoNvo > 9900099 Then
                Return "Sobregiro de saldo nvo."
            Else
                SaldoNvoBin = DecABin(mSaldoNvo, 24)
            End If

            If mPasadas > 99 Then
                Return "No pasadas inválido"
            Else
                PasadasBin = DecABin(mPasadas, 7)
            End If

            ' Order and widths must match DesEncSaldos: day 5, month 4, TpoTarj 7, year 6,
            ' SaldoAnt 24, SaldoNvo 24 and Pasadas 7, which is 77 bits, so 3 random bits again
            ' complete 88.
            InfoCla = DiaBin & MesBin & TpoTarjBin & AnoBin & SaldoAntBin & SaldoNvoBin & PasadasBin

            ChkSum = CalcChkSum(InfoCla)
            EntChkSum = Long.Parse(ChkSum, Globalization.NumberStyles.HexNumber)
            ChkSumInfo = DecABin(EntChkSum, 8)
            PreAle = DecABin(Aleatorio(1, 7), 3)
            InfoCla = ChkSumInfo & InfoCla & PreAle

            Contador = 1
            Pos = 0
            For i As Int16 = 0 To 10
                IntEncInfo(Pos) = Convert.ToInt64(Mid(InfoCla, Contador, 8), 2)
                Contador = Contador + 8
                Pos = Pos + 1
            Next

            Matriz32 = New Byte() {CByte(IntEncInfo(0)), CByte(IntEncInfo(1)), CByte(IntEncInfo(2)), _
                                CByte(IntEncInfo(3)), CByte(IntEncInfo(4)), CByte(IntEncInfo(5)), _
                                CByte(IntEncInfo(6)), CByte(IntEncInfo(7)), CByte(IntEncInfo(8)), _
                                CByte(IntEncInfo(9)), CByte(IntEncInfo(10))}
            Enc1 = Enc32.ToBase32String(Matriz32, False)

            'TAG2
            'Fecha Transaccion
            If mSCFecHr > DateSerial(2063, 12, 31) Then
                Return "El año no puede ser mayor al 2063"
            Else
                AnoBinSC = DecABin(CLng(Mid(mSCFecHr.Year.ToString, 3, 2)), 6)
            End If

            MesBinSC = DecABin(mSCFecHr.Month, 4)
            DiaBinSC = DecABin(mSCFecHr.Day, 5)

            'Informacion Tarjeta

            '~~~~~~~~~~~~~~~~~~~SCSaldoAnt
            If mSCSaldoAnt > 9900099 Then
                Return "Sobregiro de saldo ant. SC"
            Else
                SaldoAntBinSC = DecABin(mSCSaldoAnt, 24)
            End If

            '~~~~~~~~~~~~~~~~~~~SCSaldoNvo
            If mSCSaldoNvo > 9900099 Then
                Return "Sobregiro de saldo nvo. SC"
            Else
                SaldoNvoBinSC = DecABin(mSCSaldoNvo, 24)
            End If

            '~~~~~~~~~~~~~~~~~~~SCPasadas
            If mSCPasadas > 99 Then
                Return "No pasadas inválido SC"
            Else
                PasadasBinSC = DecABin(mSCPasadas, 7)
            End If

            'Construimos el Codigo en Binario
            InfoCliSC = DiaBinSC & MesBinSC & AnoBinSC & SaldoAntBinSC & SaldoNvoBinSC & PasadasBinSC

            'Calculamos el ChkSum y lo agregamos al inicio
            ChkSum = CalcChkSum(InfoCliSC)
            ' The SC layout omits TpoTarj and is 70 bits long. Seventy '0' and '1' characters XOR
            ' to hex 00 or 01, following the parity of the ones.
            EntChkSum = Long.Parse(ChkSum, Globalization.NumberStyles.HexNumber)
            ChkSumInfo = DecABin(EntChkSum, 8)

            'Calculamos de forma aleatoria
            AleInfo = DecABin(Aleatorio(60, 127), 10)

            'Incrustamos el ChkSum y el Aleatorio
            InfoCliSC = ChkSumInfo & InfoCliSC & AleInfo

            ' Aleatorio(60, 127) gave 60 to 126, padded to 10 bits, so 8 + 70 + 10 = 88 bits fill
            ' 11 bytes once more.
            Contador1 = 1
            Pos = 0

            For i As Int16 = 0 To 10
                IntEncInfo(Pos) = Convert.ToInt64(Mid(InfoCliSC, Contador1, 8), 2)
                Contador1 = Contador1 + 8
                Pos = Pos + 1
            Next

            Matriz32SC = New Byte() {CByte(IntEncInfo(0)), CByte(IntEncInfo(1)), CByte(IntEncInfo(2)), _
                               CByte(IntEncInfo(3)), CByte(IntEncInfo(4)), CByte(IntEncInfo(5)), _
                               CByte(IntEncInfo(6)), CByte(IntEncInfo(7)), CByte(IntEncInfo(8)), _
                               CByte(IntEncInfo(9)), CByte(IntEncInfo(10))}
            Enc2 = Enc32.ToBase32String(Matriz32SC, False)


        Catch ex As Exception
            Return "Error en datos generales proporcionados"
        End Try

        Return "OK"

    End Function

    ''' <summary>
    ''' peLect1 refills mFecHr, mTpoTarj, mSaldoAnt, mSaldoNvo and mPasadas, then peLect2 refills
    ''' the SC fields. Only peLect1 has its length checked, and the card fields are already
    ''' overwritten if the second code then fails.
    ''' </summary>
    Public Function DesEncSaldos(ByVal peLect1 As String, ByVal peLect2 As String) As String

        If Len(peLect1) <> 18 Then
            Return "Error: CodigoForaneo"
        End If

        Dim caInfoBin, caLectura1, caLectura2 As String
        Dim Matriz32() As Byte
        Dim EntChkSum As Int16
        Dim tmpQuitaChkSum As String
        Dim WL_DiaBin, WL_MesBin, WL_TpoTarjBin, ChkSum, ChkSumCalc As String
        Dim WL_SaldoAntBin, WL_SaldoNvoBin As String
        Dim Fec1, Fec2 As Date
        Dim WL_SCMesBin, WL_AnoBin, WL_PasadasBin, WL_SCDiaBin, WL_SCAnoBin, WL_SCSaldoAntBin, WL_SCSaldoNvoBin, WL_SCPasadas As String

        Try
            'JALO INFORMACION 1 del BOLETO
            caLectura1 = peLect1
            'Limpio la variable donde se alma el enc en binario
            caInfoBin = ""
            'Convertimos de Baae 32 a Decimal
            Matriz32 = Enc32.FromBase32String(caLectura1)

            'Convertimos el decimal a binario
            For i As Int16 = 0 To 10
                caInfoBin = caInfoBin & Convert.ToString(Matriz32(i), 2).PadLeft(8, "0"c)
            Next

            'ChkSum
            EntChkSum = Convert.ToInt16(Mid(caInfoBin, 1, 8), 2)

            ChkSum = EntChkSum.ToString("X").PadLeft(2, "0"c)

            'Quitamos chksum 
            tmpQuitaChkSum = Mid(caInfoBin, 9, 77)

            'Verificamos Chksum
            ChkSumCalc = CalcChkSum(tmpQuitaChkSum)

            ' As in DesEncriptar, the checksum covers the 77 data bits after the first byte, and
            ' the 3 random bits are dropped.
            If ChkSum <> ChkSumCalc Then
                Return "Error: Datos Inválidos"
            End If

            'Obtenemos los valores de las variables binarios
            WL_DiaBin = Mid(tmpQuitaChkSum, 1, 5)
            WL_MesBin = Mid(tmpQuitaChkSum, 6, 4)
            WL_TpoTarjBin = Mid(tmpQuitaChkSum, 10, 7)
            ' The year starts at 17 because day, month and TpoTarj take 5 + 4 + 7 = 16 bits.
            WL_AnoBin = Mid(tmpQuitaChkSum, 17, 6)
            WL_SaldoAntBin = Mid(tmpQuitaChkSum, 23, 24)
            WL_SaldoNvoBin = Mid(tmpQuitaChkSum, 47, 24)
            WL_PasadasBin = Mid(tmpQuitaChkSum, 71, 7)

            'Extraemos la Informacion Original
            'Obtenemos la Fecha
            Fec1 = New Date(2000 + Me.BinADec(WL_AnoBin), Me.BinADec(WL_MesBin), Me.BinADec(WL_DiaBin))
            'Guardamos la Fecha Convertida
            mFecHr = Fec1

            mTpoTarj = Me.BinADec(WL_TpoTarjBin)

            mSaldoAnt = BinADec(WL_SaldoAntBin)

            mSaldoNvo = BinADec(WL_SaldoNvoBin)

            mPasadas = Me.BinADec(WL_PasadasBin)

            'JALO INFORMACION 2 del BOLETO----------------------------------------------------
            caLectura2 = peLect2
            'Limpio la variable donde se alma el enc en binario
            caInfoBin = ""
            'Convertimos de Baae 32 a Decimal
            Matriz32 = Enc32.FromBase32String(caLectura2)

            'Convertimos el decimal a binario
            For i As Int16 = 0 To 10
                caInfoBin = caInfoBin & Convert.ToString(Matriz32(i), 2).PadLeft(8, "0"c)
            Next

            'ChkSum
            EntChkSum = Convert.ToInt16(Mid(caInfoBin, 1, 8), 2)

            ChkSum = EntChkSum.ToString("X").PadLeft(2, "0"c)

            'Quitamos chksum 
            tmpQuitaChkSum = Mid(caInfoBin, 9, 70)

            'Verificamos Chksum
            ChkSumCalc = CalcChkSum(tmpQuitaChkSum)

            ' The second code is checked over only 70 bits to match its shorter layout, so its 10
            ' random bits are skipped.
            If ChkSum <> ChkSumCalc Then
                Return "Error2: Datos Inválidos"
            End If

            'Obtenemos los valores de las variables binarios
            WL_SCDiaBin = Mid(tmpQuitaChkSum, 1, 5)
            WL_SCMesBin = Mid(tmpQuitaChkSum, 6, 4)
            ' With no TpoTarj in this layout, the year starts at bit 10 instead of 17.
            WL_SCAnoBin = Mid(tmpQuitaChkSum, 10, 6)
            WL_SCSaldoAntBin = Mid(tmpQuitaChkSum, 16, 24)
            WL_SCSaldoNvoBin = Mid(tmpQuitaChkSum, 40, 24)
            WL_SCPasadas = Mid(tmpQuitaChkSum, 64, 7)

            'Extraemos la Informacion Original
            'Obtenemos la Fecha
            Fec2 = New Date(2000 + Me.BinADec(WL_SCAnoBin), Me.BinADec(WL_SCMesBin), Me.BinADec(WL_SCDiaBin))
            'Guardamos la Fecha Convertida
            mSCFecHr = Fec2

            mSCSaldoAnt = BinADec(WL_SCSaldoAntBin)

            mSCSaldoNvo = BinADec(WL_SCSaldoNvoBin)

            mSCPasadas = Me.BinADec(WL_SCPasadas)

        Catch ex As Exception
            Return "Error"
        End Try

        Return "OK"

    End Function

#End Region
End Class
