''' <summary>
''' Every function binds to MasterRD.dll by name, so that file must be loadable by the process when
''' the first one is called. Each returns an Int32 that IBDual treats as success only when it is 0.
''' Buffers are declared ByRef As Byte: callers pass the first element of a Byte array, and the DLL
''' reads or writes the bytes that follow it, so the array must be large enough for the longest
''' reply. IBDual uses arrays of 201 bytes. Byte parameters such as tiempo and color receive Short
''' values from IBDual, which are narrowed on the call.
''' </summary>
Module mo_declare
    'El primer parámetro que recibe cada función es el puerto serie en el que se
    'conecta el lector, indicando un 0 en este primer parámetro, le decimos que
    'acepte la conexión directa con la USB del lector, para lo cual se debe de
    'instalar el Driver correspondiente dentro este SDK.

    '**************Funciones comunes a TODOS los tipos de lectores******************
    '***********************************************************************************

    'Inicializa puerto serial
    Public Declare Function rf_init_com Lib "MasterRD.dll" (ByVal port As Int32, ByVal baud As Int32) As Int32

    ' Cierra puerto serial
    Public Declare Function rf_ClosePort Lib "MasterRD.dll" () As Int32

    ' Inicializa tipo de tarjeta
    Public Declare Function rf_init_type Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte) As Int32

    ' Enciende/Apaga antena
    Public Declare Function rf_antenna_sta Lib "MasterRD.dll" (ByVal icdev As Short, ByVal antena As Byte) As Int32

    ' Hace sonar la bocina interna del lector
    Public Declare Function rf_beep Lib "MasterRD.dll" (ByVal icdev As Short, ByVal tiempo As Byte) As Int32

    ' Enciende el led
    Public Declare Function rf_light Lib "MasterRD.dll" (ByVal icdev As Short, ByVal color As Byte) As Int32

    ' Activa tarjeta en el rango de frecuencia
    Public Declare Function rf_request Lib "MasterRD.dll" (ByVal icdev As Short, ByVal model As Byte, ByRef TagType As Int16) As Int32

    ' Detecta colisión
    Public Declare Function rf_anticoll Lib "MasterRD.dll" (ByVal icdev As Short, ByVal bcnt As Byte, ByRef ppsnr As Byte, ByRef pRLength As Byte) As Int32

    ' Selecciona una tarjeta
    Public Declare Function rf_select Lib "MasterRD.dll" (ByVal icdev As Short, ByRef pSnr As Byte, ByVal srclen As Byte, ByRef size As Byte) As Int32

    ' Autentificación de clave de bloque
    Public Declare Function rf_M1_authentication2 Lib "MasterRD.dll" (ByVal icdev As Short, ByVal model As Byte, ByVal block As Byte, ByRef key As Byte) As Int32

    ' Lee bloque
    Public Declare Function rf_M1_read Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByRef buff As Byte, ByRef pLen As Byte) As Int32

    ' Escribe en bloque (para Mifare clásica escribe 16 bytes)
    Public Declare Function rf_M1_write Lib "MasterRD.dll" (ByVal icdev As Short, ByVal block As Byte, ByRef buff As Byte) As Int32

    Public Declare Function rf_ul_write Lib "MasterRD.dll" (ByVal icdev As Short, ByVal page As Byte, ByRef pData As Byte) As Int32

    ' Apaga la tarjeta
    Public Declare Function rf_halt Lib "MasterRD.dll" (ByVal icdev As Short) As Int32

    '********************************************
    '**** FUNCIONES DE LECTURA/ESCRITURA DE HORA
    '********************************************

    '' Leer la hora desde el reloj interno del lector
    Public Declare Function ReadTime Lib "MasterRD.dll" (ByVal icdev As Short, ByRef buff As Byte, ByRef pLen As Byte) As Int32

    '' Ajustar la hora al reloj interno del lector
    Public Declare Function WriteTime Lib "MasterRD.dll" (ByVal icdev As Short, ByRef buff As Byte) As Int32


    '//////////////////////////////////////////////////////////////////////////////////////////
    '/////////////// FUNCIONES DE TAG 15693/////////////////
    '//////////////////////////////////////////////////////////////////////////////////////////

    '-----------------------------------------------
    '--------Inventario de TAGs 15693-------
    '-----------------------------------------------
    Public Declare Function ISO15693_Inventorys Lib "MasterRD.dll" (ByVal icdev As Short,
        ByRef buff As Byte,
        ByRef pLen As Byte) As Int32
    ''' <summary>
    ''' Used for a single tag, and IB_ISO_15693_Inventory accepts only a 9-byte reply.
    ''' ISO15693_Inventorys returns several tags back to back in pLen bytes, 9 per tag, and
    ''' IB_ISO_15693_SeveralInventorys decodes up to four of them.
    ''' </summary>
    Public Declare Function ISO15693_Inventory Lib "MasterRD.dll" (ByVal icdev As Short,
        ByRef buff As Byte,
        ByRef pLen As Byte) As Int32
    '-----------------------------------------------
    '--------Obtiene el código del equipo-------
    '-----------------------------------------------
    Public Declare Function ISO15693_Get_System_Information Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByRef pData As Byte,
        ByRef pLen As Byte) As Int32
    '-----------------------------------------------
    '--------Selecciona el TAG------
    '-----------------------------------------------
    Public Declare Function ISO15693_Select Lib "MasterRD.dll" (ByVal icdev As Short,
        ByRef pUID As Byte) As Int32
    '-----------------------------------------------
    '--------Silencia TAG------
    '-----------------------------------------------
    Public Declare Function ISO15693_Stay_Quiet Lib "MasterRD.dll" (ByVal icdev As Short,
        ByRef pUID As Byte) As Int32
    '-----------------------------------------------
    '--------Resetea el TAG------
    '-----------------------------------------------
    Public Declare Function ISO15693_Reset_To_Ready Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte) As Int32

    '-----------------------------------------------
    '--------Obtiene el estado de bloqueo del bloque------
    '-----------------------------------------------
    Public Declare Function ISO15693_Get_Block_Security Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByVal block As Byte,
        ByVal number As Byte,
        ByRef pData As Byte,
        ByRef pLen As Byte) As Int32

    '-----------------------------------------------
    '--------Lee el bloque de datos------
    '-----------------------------------------------
    Public Declare Function ISO15693_Read Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByVal block As Byte,
        ByVal number As Byte,
        ByRef pData As Byte,
        ByRef pLen As Byte) As Int32
    '-----------------------------------------------
    '--------Escritura en el bloque de datos------
    '-----------------------------------------------
    Public Declare Function ISO15693_Write Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByVal block As Byte,
        ByRef pData As Byte) As Int32
    '-----------------------------------------------
    '--------Escritura en el byte AFI------
    '-----------------------------------------------
    Public Declare Function ISO15693_Write_AFI Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByVal AFI As Byte) As Int32

    '-----------------------------------------------
    '--------bloqueado del bloque de datos------
    '-----------------------------------------------
    Public Declare Function ISO15693_Lock_Block Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByVal block As Byte) As Int32
    '-----------------------------------------------
    '--------Bloqueado del byte AFI------
    '-----------------------------------------------
    Public Declare Function ISO15693_Lock_AFI Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte) As Int32
    '-----------------------------------------------
    '--------Escritura en el byte DSFID------
    '-----------------------------------------------
    Public Declare Function ISO15693_Write_DSFID Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte,
        ByVal DSFID As Byte) As Int32
    '-----------------------------------------------
    '--------Bloqueado del byte DSFID------
    '-----------------------------------------------
    Public Declare Function ISO15693_Lock_DSFID Lib "MasterRD.dll" (ByVal icdev As Short,
        ByVal model As Byte,
        ByRef pUID As Byte) As Int32
    '//////////////////////////////////////////////////////////////////////////////////////////
    '/////////////// FIN FUNCIONES DE TAG 15693/////////////////
    '//////////////////////////////////////////////////////////////////////////////////////////


    ' Activa una tarjeta NFC page
    Public Declare Function rf_ul_select Lib "MasterRD.dll" (ByVal icdev As Short, ByRef pSnr As Byte, ByRef pLen As Byte) As Int32


End Module
