''' <summary>
''' Packs the state held in the private fields (last operation date and time, mTramo, lane,
''' function, user type, class, plaza and a valid flag) into 128 bits and renders them as 32 hex
''' characters, and unpacks such text back into the same fields. Callers set the P1 properties and
''' call EncriptaDG, which checks each value against its bit width, joins fixed-width binary fields
''' with a random 4-bit filler, and returns OK plus the hex text or a Spanish error message.
''' DesEncriptaDG takes the 32 hex characters without the OK prefix, slices the bits at the same
''' offsets and writes the fields, which are then read through the same properties. Both methods
''' depend on an identical field order and identical widths.
''' </summary>
Public Class EncriptQR

    Private mClase As Integer
    Private mCarr As Integer
    Private mFecUlt As Date
    ''' <summary>
    ''' Expected as 8 characters with hour, minute and second at positions 1-2, 4-5 and 7-8, such as
    ''' 14:05:09. The decoder writes it back in that form.
    ''' </summary>
    Private mHoraUlt As String
    Private mPlaza As Integer
    ''' <summary>
    ''' Long is needed because the encoder accepts values up to 100000000099, which take 37 bits.
    ''' </summary>
    Private mTramo As Long
    Private mTpoUsr As Integer
    ''' <summary>
    ''' Travels as a single bit, 1 for True.
    ''' </summary>
    Private mValida As Boolean
    Private mFuncion As Integer


    Public Property P1FecUltOper() As Date
        Get
            Return mFecUlt
        End Get
        Set(ByVal Value As Date)
            mFecUlt = Value
        End Set
    End Property

    Public Property P1Tramo() As Long
        Get
            Return mTramo
        End Get
        Set(ByVal Value As Long)
            mTramo = Value
        End Set
    End Property

    Public Property P1Carr() As Integer
        Get
            Return mCarr
        End Get
        Set(ByVal Value As Integer)
            mCarr = Value
        End Set
    End Property

    Public Property P1TpoUsr() As Integer
        Get
            Return mTpoUsr
        End Get
        Set(ByVal Value As Integer)
            mTpoUsr = Value
        End Set
    End Property


    Public Property P1ClaseVeh() As Integer
        Get
            Return mClase
        End Get
        Set(ByVal Value As Integer)
            mClase = Value
        End Set
    End Property


    Public Property P1Plaza() As Integer
        Get
            Return mPlaza
        End Get
        Set(ByVal Value As Integer)
            mPlaza = Value
        End Set
    End Property


    Public Property P1Valida() As Boolean
        Get
            Return mValida
        End Get
        Set(ByVal Value As Boolean)
            mValida = Value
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

    Public Property P1Funcion() As Integer
        Get
            Return mFuncion
        End Get
        Set(ByVal Value As Integer)
            mFuncion = Value
        End Set
    End Property

    Public Function EncriptaDG() As String
        Dim v_Resultado As String = ""
        Dim v_Bin1 As String, v_Bin2 As String, v_Bin3 As String, v_Bin4 As String
        Dim v_Dec1 As Long, v_Dec2 As Long, v_Dec3 As Long, v_Dec4 As Long
        Dim v_Hex1 As String, v_Hex2 As String, v_Hex3 As String, v_Hex4 As String
        Dim v_Error As String

        Dim v_BinAno As String
        Dim v_BinMes As String
        Dim v_BinDia As String
        Dim v_BinHrU As String
        Dim v_BinMnU As String
        Dim v_BinScU As String
        Dim v_BinTrm As String
        Dim v_BinFnc As String
        Dim v_BinTpU As String
        Dim v_BinCJL As String
        Dim v_BinCLS As String
        Dim v_BinPLZ As String
        Dim v_BinVld As String
        Dim v_BinRnd As String

        Try

            ' Only the last two year digits are kept, in 7 bits, and the decoder adds 2000, so
            ' dates after 2099 are refused here.
            If mFecUlt > DateSerial(2099, 12, 31) Then
                v_Error = "El año no puede ser mayor al 2099"
                Return v_Error
            End If

            ' Mid yields the two-digit year as text, which is converted to Long for DecABin. For
            ' example, 2024 gives 24, written as 0011000.
            v_BinAno = DecABin(Mid(mFecUlt.Year.ToString, 3, 2), 7)
            v_BinMes = DecABin(mFecUlt.Month, 4)
            v_BinDia = DecABin(mFecUlt.Day, 5)

            ' The time must be exactly 8 characters. Its pieces go through CInt, so non-numeric
            ' text throws and ends in the generic message of the Catch.
            If Len(mHoraUlt) <> 8 Then
                v_Error = "Formato incorrecto en hora"
                Return v_Error
            End If

            ' Hour takes 5 bits (0 to 31) and minute and second take 6 bits (0 to 63). The check
            ' below rejects values that fit these widths but are not a valid time.
            v_BinHrU = DecABin(CInt(Mid(mHoraUlt, 1, 2)), 5)
            v_BinMnU = DecABin(CInt(Mid(mHoraUlt, 4, 2)), 6)
            v_BinScU = DecABin(CInt(Mid(mHoraUlt, 7, 2)), 6)

            If CInt(Mid(mHoraUlt, 1, 2)) > 23 Or CInt(Mid(mHoraUlt, 4, 2)) > 59 Or CInt(Mid(mHoraUlt, 7, 2)) > 59 Then
                v_Error = "Formato incorrecto en hora"
                Return v_Error
            End If

            ' Each limit below keeps its value inside its bit width: 100000000099 < 2^37, 1000000
            ' < 2^20, 200 < 2^8, 100 < 2^7 and 1000 < 2^10. A larger value would lengthen its
            ' binary text and shift every later field.
            If mTramo > 100000000099 Then
                v_Error = "El saldo no puede ser mayor a 1000,000,000.99"
                Return v_Error
            End If

            v_BinTrm = DecABin(mTramo, 37)

            If mCarr > 1000000 Then
                v_Error = "Los Carril no pueden ser mayores a 1000,000"
                Return v_Error
            End If

            v_BinCJL = DecABin(mCarr, 20)

            If mFuncion > 200 Then
                v_Error = "La función no puede ser mayor a 200"
                Return v_Error
            End If

            v_BinFnc = DecABin(mFuncion, 8)

            If mTpoUsr > 100 Then
                v_Error = "El tipo de usuario no puede ser mayor a 100"
                Return v_Error
            End If

            v_BinTpU = DecABin(mTpoUsr, 7)

            If mClase > 200 Then
                v_Error = "La clase no puede ser mayor a 200"
                Return v_Error
            End If

            v_BinCLS = DecABin(mClase, 8)

            If mPlaza > 1000 Then
                v_Error = "La Plaza no puede ser mayor a 1000"
                Return v_Error
            End If

            v_BinPLZ = DecABin(mPlaza, 10)

            v_BinVld = IIf(mValida, "1", "0")

            ' Aleatorio returns 0 to 14, which fits in 4 bits, so repeated encodings of the same
            ' data usually give different hex.
            v_BinRnd = DecABin(Aleatorio(), 4)

            ' Order and widths: day 5, month 4, year 7, mTramo 37, lane 20, function 8, random 4,
            ' user type 7, class 8, plaza 10, valid 1, hour 5, minute 6, second 6. The total is
            ' 128 bits, and DesEncriptaDG reads at these same offsets.
            v_Resultado = v_BinDia & v_BinMes & v_BinAno & v_BinTrm & v_BinCJL & v_BinFnc & v_BinRnd & v_BinTpU & v_BinCLS & v_BinPLZ & v_BinVld & v_BinHrU & v_BinMnU & v_BinScU

            v_Bin1 = Mid(v_Resultado, 1, 32)
            v_Bin2 = Mid(v_Resultado, 33, 32)
            v_Bin3 = Mid(v_Resultado, 65, 32)
            v_Bin4 = Mid(v_Resultado, 97, 32)

            ' Each 32-bit slice converts to a value from 0 to 4294967295, which fits in Int64.
            v_Dec1 = Convert.ToInt64(v_Bin1, 2)
            v_Dec2 = Convert.ToInt64(v_Bin2, 2)
            v_Dec3 = Convert.ToInt64(v_Bin3, 2)
            v_Dec4 = Convert.ToInt64(v_Bin4, 2)

            ' Padding to 8 keeps every slice at a fixed 8 hex digits, so 1A3 becomes 000001A3 and
            ' the decoder can split by position.
            v_Hex1 = v_Dec1.ToString("X").PadLeft(8, "0")
            v_Hex2 = v_Dec2.ToString("X").PadLeft(8, "0")
            v_Hex3 = v_Dec3.ToString("X").PadLeft(8, "0")
            v_Hex4 = v_Dec4.ToString("X").PadLeft(8, "0")

            ' Success is marked by the OK prefix, making 34 characters. Error results are plain
            ' messages without it.
            Return "OK" & v_Hex1 & v_Hex2 & v_Hex3 & v_Hex4

        Catch Exp As Exception
            ' Any conversion error above is reduced to this one message, and the exception details
            ' are dropped.
            v_Error = "Error en datos genrales proporcionados"
            Return v_Error

        End Try

    End Function

    Protected Function DecABin(ByVal peNum As Long, ByVal pePadLeft As Short) As String
        ' Produces base-2 text left-padded with zeros to at least pePadLeft digits. A longer value
        ' is not cut, so each width is held only by the callers' limit checks.
        Return Convert.ToString(peNum, 2).PadLeft(pePadLeft, "0")
    End Function

    Protected Function BinADec(ByVal peBin As String) As Long
        ' Inverse of DecABin; Convert throws on any character other than 0 or 1.
        Return Convert.ToInt64(peBin, 2)
    End Function

    Protected Function Aleatorio() As Integer
        ' Static keeps one Random per instance across calls instead of creating a new one each
        ' time. The upper bound of Next is exclusive, so results run from 0 to 14.
        Static generador As New System.Random
        Return generador.Next(0, 15)
    End Function


    Public Function DesEncriptaDG(ByVal peLectura As String) As String
        Dim szResultado As String = ""
        Dim sgAno As String, sgMes As String, sgDia As String
        Dim sgCarr As String, sgClase As String, sgPlaza As String
        Dim sgHrU As String, sgMnU As String, sgSgU As String
        Dim sgTrmo As String, sgFnc As String, sgTpo As String
        Dim sgVld As String, sgRnd As String
        Dim v_Bin1 As String, v_Bin2 As String, v_Bin3 As String, v_Bin4 As String
        Dim v_Dec1 As Long, v_Dec2 As Long, v_Dec3 As Long, v_Dec4 As Long

        Dim dtFechaUltimoPase As Date
        Dim sLectura1 As String, sLectura2 As String, sLectura3 As String, sLectura4 As String

        Dim HoraUltimoPase As Date

        'Verificar longitud parametro de entrada
        If Len(peLectura) <> 32 Then
            Return "Cadena de entrada incorrecta"
        End If

        ' Input is the hex text without OK: four 8-character groups, each one 32-bit slice.
        sLectura1 = Mid(peLectura, 1, 8)
        sLectura2 = Mid(peLectura, 9, 8)
        sLectura3 = Mid(peLectura, 17, 8)
        sLectura4 = Mid(peLectura, 25, 8)

        ' Parsing with HexNumber throws on non-hex characters, and this method has no handler, so
        ' the exception reaches the caller.
        v_Dec1 = Int64.Parse(sLectura1, System.Globalization.NumberStyles.HexNumber)
        v_Dec2 = Int64.Parse(sLectura2, System.Globalization.NumberStyles.HexNumber)
        v_Dec3 = Int64.Parse(sLectura3, System.Globalization.NumberStyles.HexNumber)
        v_Dec4 = Int64.Parse(sLectura4, System.Globalization.NumberStyles.HexNumber)

        ' Padding back to 32 restores the leading zeros lost in the numeric value, so the offsets
        ' below line up with the encoder's layout.
        v_Bin1 = Convert.ToString(v_Dec1, 2).PadLeft(32, "0")
        v_Bin2 = Convert.ToString(v_Dec2, 2).PadLeft(32, "0")
        v_Bin3 = Convert.ToString(v_Dec3, 2).PadLeft(32, "0")
        v_Bin4 = Convert.ToString(v_Dec4, 2).PadLeft(32, "0")

        szResultado = v_Bin1 + v_Bin2 + v_Bin3 + v_Bin4

        sgDia = Mid(szResultado, 1, 5)
        sgMes = Mid(szResultado, 6, 4)
        sgAno = Mid(szResultado, 10, 7)
        sgTrmo = Mid(szResultado, 17, 37)
        sgCarr = Mid(szResultado, 54, 20)
        sgFnc = Mid(szResultado, 74, 8)
        sgRnd = Mid(szResultado, 82, 4)
        sgTpo = Mid(szResultado, 86, 7)
        sgClase = Mid(szResultado, 93, 8)
        sgPlaza = Mid(szResultado, 101, 10)
        sgVld = Mid(szResultado, 111, 1)

        sgHrU = Mid(szResultado, 112, 5)
        sgMnU = Mid(szResultado, 117, 6)
        sgSgU = Mid(szResultado, 123, 6)

        ' The year field holds only two digits, so 2000 is added. An impossible month or day, such
        ' as 0, makes the Date constructor throw.
        dtFechaUltimoPase = New Date(2000 + BinADec(sgAno), BinADec(sgMes), BinADec(sgDia))

        mFecUlt = dtFechaUltimoPase
        mTramo = BinADec(sgTrmo)
        mCarr = BinADec(sgCarr)
        mFuncion = BinADec(sgFnc)
        mTpoUsr = BinADec(sgTpo)
        mClase = BinADec(sgClase)
        mPlaza = BinADec(sgPlaza)
        ' CBool turns the bit text 1 into True and 0 into False.
        mValida = CBool(sgVld)

        ' A fixed date only holds and checks the time parts. Hour, minute and second are then
        ' rebuilt as two digits each, HH:MM:SS, the form EncriptaDG accepts.
        HoraUltimoPase = New Date(2001, 1, 1, BinADec(sgHrU), BinADec(sgMnU), BinADec(sgSgU))

        mHoraUlt = HoraUltimoPase.Hour.ToString.PadLeft(2, "0") & ":" & _
                    HoraUltimoPase.Minute.ToString.PadLeft(2, "0") & ":" & _
                    HoraUltimoPase.Second.ToString.PadLeft(2, "0")

        ' The return value is only a status; the decoded values are read through the P1
        ' properties.
        Return "OK"

    End Function

End Class
