''' <summary>
''' Codificación Base32 (RFC 4648) de los arreglos de bytes de Boleto.
''' </summary>
Public Class Enc32

    ''' <summary>
    ''' Convierte los bytes en una cadena Base32
    ''' </summary>
    ''' <param name="Datos">Bytes a codificar</param>
    ''' <param name="Relleno">Indica si se agrega el relleno "="</param>
    ''' <returns>Cadena en Base32</returns>
    Public Shared Function ToBase32String(ByVal Datos() As Byte, ByVal Relleno As Boolean) As String
        Return SimpleBase.Base32.Rfc4648.Encode(Datos, Relleno)
    End Function

    ''' <summary>
    ''' Convierte una cadena Base32 en los bytes que representa
    ''' </summary>
    ''' <param name="Cadena">Cadena en Base32</param>
    ''' <returns>Bytes decodificados</returns>
    Public Shared Function FromBase32String(ByVal Cadena As String) As Byte()
        Return SimpleBase.Base32.Rfc4648.Decode(Cadena)
    End Function

End Class
