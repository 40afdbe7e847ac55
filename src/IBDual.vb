''' <summary>
''' Clase para lectura de tarjetas IB
''' </summary>
''' <remarks></remarks>
Public Class IBDual
    ''' <summary>
    ''' Cierra el puerto
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CierraPto() As String
        ' rf_ClosePort reports failure as any nonzero value. Only zero becomes "OK", and the
        ' numeric code is not passed on to the caller.
        Dim a As Integer
        a = rf_ClosePort()
        If a <> 0 Then Return "Error"
        Return "OK"
    End Function

    ''' <summary>
    ''' Abre el puerto serie
    ''' </summary>
    ''' <param name="Pto">Indica el puerto a abrir</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AbrePto(ByVal Pto As Short) As String
        Dim a As Integer
        ' Port 0 is refused before rf_init_com is called, so this method only opens numbered
        ' ports, always at 19200 baud.
        Dim Baud As Integer = 19200
        If Pto = 0 Then Return "Puerto Inválido"
        a = rf_init_com(Pto, Baud)
        If a <> 0 Then Return "Error"
        Return "OK"
    End Function

    ''' <summary>
    ''' Obtiene el UID de la tarjeta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SolicitaUID() As String
        Dim a As Integer
        Dim aux1 As String
        Dim s As Byte
        Dim u(200) As Byte
        Dim TagType As Short

        ' Callers test for the "OK" prefix. On success the rest of the string is the UID in hex,
        ' so a four-byte UID gives "OK" followed by eight characters.
        a = rf_request(0, &H52, TagType)
        If a <> 0 Then Return "Error en solicitud" 'en el TAG.
        ' The DLL writes the UID into u starting at element 0 and its length into s.
        a = rf_anticoll(0, 4, u(0), s)
        If a <> 0 Then Return "Error por varias tarjetas" 'colisión
        aux1 = ""
        ' Each byte becomes two uppercase hex digits, so 10 gives "0A". With s at zero the loop
        ' does not run.
        For a = 0 To s - 1
            aux1 = aux1 & (Right("00" & Hex(u(a)), 2))
        Next
        ' Select reuses the UID from anticollision, so it must come after it. A select failure
        ' discards the UID already built.
        a = rf_select(0, u(0), 4, s)
        If a <> 0 Then Return "Error en transaccion" 'seleccionar
        Return "OK" & aux1
    End Function

    ''' <summary>
    ''' Lee los datos de un bloque
    ''' </summary>
    ''' <param name="LlaveA">Indica si se usa la llave A o la B</param>
    ''' <param name="Llave">Indica la llave</param>
    ''' <param name="Bloque">Indica el bloque a leer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LeeTarjeta(ByVal LlaveA As Boolean, ByVal Llave As String, ByVal Bloque As Integer, ByVal EsNFC As Boolean) As String
        Dim a As Integer
        Dim Bloq As Byte
        Dim ModoLlave As Byte
        Dim leidos As Byte
        Dim BytesLlave(200) As Byte
        Dim bloques(200) As Byte
        Dim Cadena As String
        ' The key must be six bytes written as 12 hex characters. Spaces around it are trimmed
        ' here but not in EscribeTarjeta, and the check applies even when EsNFC skips
        ' authentication.
        If Len(Trim(Llave)) <> 12 Then Return "Error en longitud de llave"
        For a = 0 To 5

            ' Each pair of characters is read as one hex byte, so "FF" becomes 255.
            BytesLlave(a) = Val("&H" & Mid(Trim(Llave), a * 2 + 1, 2))
        Next
        ' The reader is never called for a block outside 0 to 63.
        If Bloque < 0 Or Bloque > 63 Then Return "Error en numero de bloque"
        If LlaveA Then ModoLlave = &H60 'Llave A.
        If LlaveA = False Then ModoLlave = &H61 'Llave B.
        Bloq = Bloque 'Bloque de la tarjeta.
        If EsNFC = False Then
            a = rf_M1_authentication2(0, ModoLlave, Bloq, BytesLlave(0))
            'VALIDAR LA AUTENTIFICACIÓN CON CADENA DE ERROR SI RESULTA NEGATIVO
            If a <> 0 Then Return "Error de autenticacion"
        End If
        ' leidos is the byte count the reader returned, so a 16-byte block comes back as "OK"
        ' followed by 32 hex characters.
        a = rf_M1_read(0, Bloq, bloques(0), leidos)
        If a <> 0 Then Return "Error en lectura de tarjeta"
        Cadena = ""
        For a = 0 To leidos - 1
            Cadena = Cadena & (Right("00" & Hex(bloques(a)), 2))
        Next
        Return "OK" & Cadena
    End Function

    ''' <summary>
    ''' Escribe datos en la tarjeta
    ''' </summary>
    ''' <param name="LlaveA">Indica si se usa la llave A o la B</param>
    ''' <param name="Llave">Indica la llave</param>
    ''' <param name="Bloque">Indica el bloque a escribir</param>
    ''' <param name="Datos">Datos a escribir</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EscribeTarjeta(ByVal LlaveA As Boolean, ByVal Llave As String, ByVal Bloque As Integer, ByVal Datos As String, ByVal EsNFC As Boolean) As String
        Dim a As Integer
        Dim Bloq As Byte
        Dim ModoLlave As Byte
        Dim BytesLlave(200) As Byte
        Dim BytesDatos(200) As Byte
        Dim NumB As Short 'cuenta las direcciones posibles en la memoria de la tarjeta

        ' Only the Mifare path needs a key, so NFC callers can pass an empty one. The length here
        ' is checked without trimming.
        If EsNFC = False Then
            If Len(Llave) <> 12 Then Return "Error en longitud de llave"
            For a = 0 To 5
                BytesLlave(a) = Val("&H" & Mid(Llave, a * 2 + 1, 2))
            Next
        End If

        ' NFC writes are limited to blocks 0 to 15, Mifare writes to blocks 0 to 63.
        NumB = IIf(EsNFC = True, 15, 63)
        If Bloque < 0 Or Bloque > NumB Then Return "Error en numero de bloque"
        ' Exactly 16 bytes are always taken from the first 32 characters of Datos. Anything after
        ' character 32 never reaches the card.
        For a = 0 To 15
            BytesDatos(a) = Val("&H" & Mid(Datos, a * 2 + 1, 2))
        Next
        Bloq = Bloque
        If EsNFC = False Then
            If LlaveA = True Then ModoLlave = &H60 Else ModoLlave = &H61
            a = rf_M1_authentication2(0, ModoLlave, Bloq, BytesLlave(0))
            If a <> 0 Then Return "Error de autenticación"
        End If
        ' NFC writes use the same 16-byte call, which is why GrabaPg56789NFC pads each page to 32
        ' characters.
        a = rf_M1_write(0, Bloq, BytesDatos(0))
        If a <> 0 Then Return "Error al escribir en tarjeta"
        Return "OK"
    End Function

    ''' <summary>
    ''' Hace sonar la bocina interna del lector
    ''' </summary>
    ''' <param name="Duracion">Indica la duración del sonido</param>
    ''' <remarks></remarks>
    Public Sub Beep(ByVal Duracion As Short)
        ' Duracion is passed on as a Byte, and the DLL result is not reported to the caller.
        rf_beep(0, Duracion)
    End Sub

    ''' <summary>
    ''' Activa el led del lector (el lector permanece encendido durante el tiempo que se haya programado)
    ''' </summary>
    ''' <param name="Color">Indica la duración y el color a utilizar</param>
    ''' <remarks></remarks>
    Public Sub Led(ByVal Color As Short)
        ' Color is passed on as a Byte, and the DLL result is not reported to the caller.
        rf_light(0, Color)
    End Sub

    ''' <summary>
    ''' Obtiene el UID de la tarjeta
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SolicitaUIDNFC() As String
        Dim a As Integer
        Dim aux1 As String
        Dim s As Byte
        Dim u(200) As Byte
        Dim TagType As Short

        a = rf_request(0, &H52, TagType)
        If a <> 0 Then Return "Error en solicitud" 'en el TAG.
        ' Unlike SolicitaUID there is no anticollision step; rf_ul_select returns the UID and its
        ' length s directly.
        a = rf_ul_select(0, u(0), s)
        If a <> 0 Then Return "Error en transaccion" 'seleccionar
        aux1 = ""
        For a = 0 To s - 1
            aux1 = aux1 & (Right("00" & Hex(u(a)), 2))
        Next
        Return "OK" & aux1
    End Function

    ''' <summary>
    ''' Escribe 4 Bytes de información en cada página
    ''' </summary>
    ''' <param name="Cadena">Cadena a grabar (MÁXIMO 40 BYTES DE LONGITUD)</param>
    ''' <returns>Texto con el mensaje de error ó 'OK' en caso de éxito en la operación</returns>
    ''' <remarks></remarks>
    Public Function GrabaPg56789NFC(ByVal Cadena As String) As String
        Dim Respuesta As String
        Respuesta = ""

        ' LED 3 is set before the first write, LED 1 after any failed write, and LED 2 with the
        ' double beep only when every page succeeded. Writes are not undone, so a failure on page
        ' 7 leaves pages 5 and 6 already written.
        Led(3)
        ' Cadena is cut into 8 characters for each of pages 5 to 9, 40 characters in all.
        ' Each slice is padded with "0" to 32 characters, so "A1B2C3D4" is sent as "A1B2C3D4"
        ' followed by 24 zeros.
        Respuesta = EscribeTarjeta(True, "", 5, Mid(Cadena, 1, 8).PadRight(32, "0"c), True)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, "", 6, Mid(Cadena, 9, 8).PadRight(32, "0"c), True)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, "", 7, Mid(Cadena, 17, 8).PadRight(32, "0"c), True)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, "", 8, Mid(Cadena, 25, 8).PadRight(32, "0"c), True)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, "", 9, Mid(Cadena, 33, 8).PadRight(32, "0"c), True)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Beep(30) : Beep(20)
        Led(2)
        Return "OK"
    End Function

    ''' <summary>
    ''' Función que graba los datos necesarios para el tipo de Tarjeta de ENTRADA al Evento, en base al Número de Serie de
    ''' la propia tarjeta para que sea reconocida por el sistema, estos datos se encuentran en las PÁGINAS 4 y 5.
    ''' Se necesita de una clave para permitir el acceso de escritura.
    ''' </summary>
    ''' <param name="Cadena">Texto con los parámetros, van separados por comas. 
    ''' Los datos que se requieren son:
    ''' --Número de teléfono (8 Caracteres)
    ''' --Nombre (40 Caracteres)
    ''' --Apellidos (40 Caracteres)
    ''' --Código de invitación (Por lo menos, ocho dígitos o el Número de teléfono)
    ''' --Nombre del Club (4 a 15 Caracteres)
    ''' --Logotipo del Club (Hasta 16 Caracteres)
    ''' Es importanto mantener ciertas indicaciones, la longitud de los Números de Serie de las tarjetas es de 10 Caracteres,
    ''' siendo el 6° y 7° los que van a permitir reconocer el sistema que es compatible, los valores válidos son el 08 y el 09.
    ''' La memoria interna de las tarjetas únicamente cuantas con un máximo de 64 páginas, cada página tiene 4 bytes, esto 
    ''' corresponde a 4 Símbolos del sistema Hexadecimal, si se considera que solo se dispone de las páginas 4, 5, 6 y 7 se
    ''' procedió a realizar un modelo de datos en Hexadecimal, y se obtuvo la cantidad de Caracteres que se requieren para 
    ''' de estos 4 Bytes (siendo X, Y y Z los valores en Hexadecimal).
    ''' Número de teléfono -----> 22XXYYXX --- 4 Bytes --- 4 Caracteres
    ''' Nombre -----------------> XXXXXXXX --- 20 Bytes **--- 20 Caracteres
    ''' Código de invitación ---> YYYYYYYY --- 4 Bytes --- 4 Caracteres
    ''' Apellidos --------------> XXXXXXXX --- 20 Bytes **--- 20 Caracteres
    ''' Nombre del Club --------> XXXXYYXX --- 4 Bytes --- 4 Caracteres
    ''' Logotipo del Club ------> YYYYYYYY_XXXXXXXX --- 8 Bytes --- 8 Caracteres
    ''' -----------------------------------------------------------------------
    ''' 44 Bytes --- 44 Caracteres
    ''' (**) Los datos de Nombre y Apellidos fueron ajustados para dejar un total de 20 Bytes para toda la tarjeta.
    ''' </param>
    ''' <returns>Texto con el mensaje de error ó 'OK' en caso de éxito en la operación</returns>
    ''' <remarks></remarks>
    Public Function GrabaPg45Ent(ByVal Cadena As String, ByVal KeyA As String) As String
        Dim Aleatorio As String
        Dim Valores As Short
        Dim Respuesta As String

        Respuesta = ""
        ' Same LED and beep sequence as GrabaPg56789NFC, with key A used for both blocks.
        Led(3)
        Aleatorio = ""
        For Valores = 1 To 28
            ' Rnd returns values from 0 up to but not including 1, so each character is one of the
            ' digits "0" to "9", which are also valid hex.
            Aleatorio = Aleatorio & Chr(Rnd() * 9 + 48)
        Next
        ' Block 4 takes characters 1 to 32. Block 5 takes up to 36 characters from position 33,
        ' but EscribeTarjeta uses only the first 32. The random digits reach the card only when
        ' Cadena is shorter than 64 characters; a 40-character Cadena puts 8 data characters and
        ' 24 random digits in block 5.
        Respuesta = EscribeTarjeta(True, KeyA, 4, Mid(Cadena, 1, 32), False)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, KeyA, 5, Mid(Cadena, 33, 36) & Aleatorio, False)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Beep(30) : Beep(20)
        Led(2)
        Return "OK"
    End Function

    ''' <summary>
    ''' Función que graba los datos necesarios para el tipo de Tarjeta de Servicios a las Mesas y salida del Evento, en 
    ''' base al Número de Serie de la propia tarjeta para que sea reconocida por el sistema, estos datos se encuentran en 
    ''' las PÁGINAS 8, 9 y 10.
    ''' Se necesita de una clave para permitir el acceso de escritura.
    ''' </summary>
    ''' <param name="Cadena">Texto con los parámetros, van separados por comas. 
    ''' Los datos que se requieren son:
    ''' --Saldo Consumible (6 Caracteres)
    ''' --Saldo Devoluciones (6 Caracteres)
    ''' --Saldo Extras (6 Caracteres)
    ''' Es importanto mantener ciertas indicaciones, la longitud de los Números de Serie de las tarjetas es de 10 Caracteres,
    ''' siendo el 6° y 7° los que van a permitir reconocer el sistema que es compatible, los valores válidos son el 08 y el 09.
    ''' La memoria interna de las tarjetas únicamente cuantas con un máximo de 64 páginas, cada página tiene 4 bytes, esto 
    ''' corresponde a 4 Símbolos del sistema Hexadecimal, si se considera que solo se dispone de las páginas 8, 9 y 10 se
    ''' procedió a realizar un modelo de datos en Hexadecimal, y se obtuvo la cantidad de Caracteres que se requieren para 
    ''' de estos 4 Bytes (siendo X, Y y Z los valores en Hexadecimal).
    ''' Saldo Consumible ------> XXXYYYXX --- 4 Bytes --- 4 Caracteres
    ''' Saldo Devoluciones ----> YYYZZZYY --- 4 Bytes --- 4 Caracteres
    ''' Saldo Extras ----------> ZZZXXXZZ --- 4 Bytes --- 4 Caracteres
    ''' -----------------------------------------------------------------------
    ''' 12 Bytes --- 12 Caracteres
    ''' </param>
    ''' <returns>Texto con el mensaje de error ó 'OK' en caso de éxito en la operación</returns>
    ''' <remarks></remarks>
    Public Function GrabaPg8910Saldos(ByVal Cadena As String, ByVal KeyA As String) As String
        Dim Aleatorio As String
        Dim Valores As Short
        Dim Respuesta As String

        Respuesta = ""
        Led(3)
        Aleatorio = ""
        For Valores = 1 To 24
            ' Block 10 gets characters 65 to 72 followed by these 24 digits, exactly 32
            ' characters: four data bytes, then twelve bytes of random digit pairs.
            Aleatorio = Aleatorio & Chr(Rnd() * 9 + 48)
        Next
        ' Blocks 8 and 9 take characters 1 to 32 and 33 to 64. A failure on block 9 or 10 leaves
        ' the earlier blocks already written.
        Respuesta = EscribeTarjeta(True, KeyA, 8, Mid(Cadena, 1, 32), False)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, KeyA, 9, Mid(Cadena, 33, 32), False)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Respuesta = EscribeTarjeta(True, KeyA, 10, Mid(Cadena, 65, 8) & Aleatorio, False)
        If Mid(Respuesta, 1, 2) <> "OK" Then Led(1) : Return "Error de Lectura/Escritura"
        Beep(30) : Beep(20)
        Led(2)
        Return "OK"
    End Function

    Public Function IB_ISO_15693_Inventory() As String 'Añadido el 25 de Enero de 2015
        Dim uID(200) As Byte
        Dim longi As Byte
        Dim a As Integer
        Dim devuelve As String = ""

        'USAMOS INVENTORY, ASI SOLICITAMOS Y TENEMOS YA EL UID
        a = ISO15693_Inventory(0, uID(0), longi)
        If a <> 0 Then Return "Error: Find Card Fail¡"
        For a = 0 To longi - 1
            devuelve &= (Right("00" & Hex(uID(a)), 2))
        Next
        ' A single tag yields 9 bytes. The first byte is dropped and the other eight form the
        ' 16-character UID, kept in reader order. Any other length, including several tags, is
        ' reported as an error.
        If longi = 9 Then Return "OK" & Mid(devuelve, 3, 16) Else Return "Error: Fallo desconocido"
    End Function

    Public Function IB_ISO_15693_ReadBlock(ByVal UID As String, ByVal Bloque As Short) As String 'Añadido el 25 de Enero de 2015
        Dim u(200) As Byte
        Dim bytesUID(200) As Byte
        Dim longi As Byte
        Dim a As Integer
        Dim devuelve As String = ""

        Try
            ' UID must be the 16 hex characters returned by IB_ISO_15693_Inventory, and its bytes
            ' are sent in that same order.
            For a = 0 To 7
                bytesUID(a) = Val("&H" & Mid(UID, a * 2 + 1, 2))
            Next
            a = ISO15693_Read(0, 6, bytesUID(0), Bloque, 1, u(0), longi)
            If a <> 0 Then Return "Error"
            For a = 0 To longi - 1
                devuelve &= (Right("00" & Hex(u(a)), 2))
            Next
            ' On success the hex is returned without an "OK" prefix, so the prefix test used
            ' elsewhere does not apply. A failed read or an exception yields "Error".
            Return devuelve
        Catch ex As Exception
            Return "Error"
        End Try
    End Function

    Public Function IB_SET_ISO_15693() As Boolean 'Añadido el 25 de Enero de 2015
        Dim a As Integer

        a = rf_init_type(0, 49) 'FIJO PARA QUE SEA TAG ISO15693.
        ' Only a zero result from rf_init_type counts as success.
        If a = 0 Then Return True Else Return False
    End Function

    Public Function IB_ISO_15693_WriteBlock(ByVal Inventory As String, ByVal Bloque As Short, ByVal Dato As String) As Boolean 'Añadido el 25 de Enero de 2015
        Dim u(200) As Byte
        Dim uID(200) As Byte
        Dim a As Integer

        Try
            ' Same UID format as IB_ISO_15693_ReadBlock.
            For a = 0 To 7
                uID(a) = Val("&H" & Mid(Inventory, a * 2 + 1, 2))
            Next
            For a = 0 To 4
                u(a) = Val("&H" & Mid(Dato, a * 2 + 1, 2))
            Next
            a = ISO15693_Write(0, 6, uID(0), Bloque, u(0))
            If a = 0 Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IB_ISO_15693_SeveralInventorys(ByRef NumInventorys As Short, ByRef ListaInvs As String) As Boolean 'Añadido el 12 de Mayo de 2015
        Dim uID(200) As Byte
        Dim longi As Byte
        Dim a As Integer
        Dim devuelve As String = ""

        Try
            'USAMOS INVENTORY, ASI SOLICITAMOS Y TENEMOS YA EL UID
            a = ISO15693_Inventorys(0, uID(0), longi)
            ' A failed inventory returns True with NumInventorys set to 0, so the caller sees a
            ' reader error the same way as no tag in range.
            If a <> 0 Then NumInventorys = 0 : Return True

            ' Any reply length other than 9, 18, 27 or 36, such as five tags, gives no tags.
            NumInventorys = 0 : ListaInvs = ""
            For a = 0 To longi - 1
                devuelve &= (Right("00" & Hex(uID(a)), 2))
            Next
            ' Each tag takes 9 bytes (18 hex characters) and its first byte is skipped, so the
            ' UIDs start at characters 3, 21, 39 and 57, in reader order as IB_ISO_15693_Inventory
            ' returns them.
            If longi = 9 Then 'Esto quiere decir que lee UNO
                ListaInvs = Mid(devuelve, 3, 16)
                NumInventorys = 1
            End If
            If longi = 18 Then 'Esto quiere decir que lee DOS
                ListaInvs = Mid(devuelve, 3, 16) & "," & Mid(devuelve, 21, 16)
                NumInventorys = 2
            End If
            If longi = 27 Then 'Esto quiere decir que lee TRES
                ListaInvs = Mid(devuelve, 3, 16) & "," & Mid(devuelve, 21, 16) & "," & Mid(devuelve, 39, 16)
                NumInventorys = 3
            End If
            If longi = 36 Then 'Esto quiere decir que lee CUATRO
                ListaInvs = Mid(devuelve, 3, 16) & "," & Mid(devuelve, 21, 16) & "," & Mid(devuelve, 39, 16) & "," & Mid(devuelve, 57, 16)
                NumInventorys = 4
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

End Class
