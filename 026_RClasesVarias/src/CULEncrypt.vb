Imports System
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports Crisis.Geometry

Public Class CULEncrypt

    Private TripleDes As New TripleDESCryptoServiceProvider

    Sub New()
        ' Initialize the crypto provider.
        TripleDes.Key = TruncateHash("CLAVE_CIFRADO_PLACEHOLDER", TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("IV_PLACEHOLDER", TripleDes.BlockSize \ 8)
    End Sub

    Private Function EncryptData(ByVal plaintext As String) As String

        ' Convert the plaintext string to a byte array.
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)

        ' Create the stream.
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream.
        Dim encStream As New CryptoStream(ms, _
        TripleDes.CreateEncryptor(), _
        System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        ' Convert the encrypted stream to a printable string.
        Return Convert.ToBase64String(ms.ToArray)

    End Function

    Private Function DecryptData(ByVal encryptedtext As String) As String

        ' Convert the encrypted text string to a byte array.
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

        ' Create the stream.
        Dim ms As New System.IO.MemoryStream
        ' Create the decoder to write to the stream.
        Dim decStream As New CryptoStream(ms, _
        TripleDes.CreateDecryptor(), _
        System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()

        ' Convert the plaintext stream to a string.
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)

    End Function

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key. 
        Dim keyBytes() As Byte = Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash. 
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    ''' <summary>
    ''' se almacena un CUL en formato TripleDES
    ''' </summary>
    ''' <param name="CUL">Path del archivo desencriptado (CUL)</param>
    ''' <param name="CULBin">Nombre con el que se almacena el archivo final encriptado</param>
    Public Sub EncryptCUL(ByVal CUL As String, ByVal CULBin As String)
        Try
            'File que se va a crear (encriptado)
            'Se usa siempre el mismo cifrado
            Dim fsOut As FileStream = File.Open(CULBin, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            'TDES para encriptacion
            'Crea el stream y lo cabecea con la clave y el iv
            'Se le pasa como parámetro todo lo necesario para el TDES a partir de la variable de clase
            Dim csEncrypted As CryptoStream = New CryptoStream(fsOut, New TripleDESCryptoServiceProvider().CreateEncryptor(Me.TripleDes.Key, Me.TripleDes.IV), CryptoStreamMode.Write)
            Dim swEncrypted As StreamWriter = New StreamWriter(csEncrypted)
            Dim srRead As StreamReader = New IO.StreamReader(CUL)
            Dim linea As String
            While Not srRead.EndOfStream
                linea = srRead.ReadLine
                swEncrypted.WriteLine(linea)
            End While
            srRead.Close()
            swEncrypted.Close()

            csEncrypted.Close()

            fsOut.Close()

        Catch exCrypto As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", exCrypto.Message)
            Throw
        Catch exFile As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", exFile.Message)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Recupera los efectos de una temporalidad (el CULBin contiene un solo escenario)
    ''' </summary>
    ''' <param name="CULBin">Path del archivo CUL encriptado</param>
    ''' <returns>Hashtable conteniendo el número de efecto,y los dos puntos que lo delimitan</returns>
    ''' <remarks>Formato CSV dentro del archivo:
    ''' Efecto|X1|Y1|X2|Y2</remarks>
    Public Function DecryptCUL(ByVal CULBin As String) As Hashtable
        Dim fsOut As FileStream = Nothing
        Try
            'Tabla hash que se va a devolver
            Dim tabla As New Hashtable

            'File que se va a leer (cifrado)
            fsOut = File.Open(CULBin, FileMode.Open, FileAccess.Read, FileShare.Read)

            'Crea el stream y lo cabecea con la clave y el iv
            'Se le pasa como parámetro todo lo necesario para el TDES a partir de la variable de clase
            Dim csEncrypted As CryptoStream = New CryptoStream(fsOut, New TripleDESCryptoServiceProvider().CreateDecryptor(Me.TripleDes.Key, Me.TripleDes.IV), CryptoStreamMode.Read)

            'Crear reader
            Dim srEncrypted As StreamReader = New IO.StreamReader(csEncrypted)

            'Leer la cabecera
            Dim cabecera As String = srEncrypted.ReadLine

            'Inicio
            Do While Not srEncrypted.EndOfStream
                Try

                    Dim linea As String = srEncrypted.ReadLine
                    Dim campos As String() = linea.Split("|")
                    Dim efectos(1) As PointType
                    efectos(0) = New PointType : efectos(1) = New PointType
                    Dim efecto As Integer = campos(0)
                    efectos(0).x = Convert.ToDouble(campos(1))
                    efectos(0).y = Convert.ToDouble(campos(2))
                    efectos(1).x = Convert.ToDouble(campos(3))
                    efectos(1).y = Convert.ToDouble(campos(4))
                    If Not tabla.ContainsKey(efecto) Then
                        tabla.Add(efecto, efectos)
                    End If
                Catch ex As Exception
                End Try
            Loop

            'Cerrar
            srEncrypted.Close()
            csEncrypted.Close()
            fsOut.Close()

            Return tabla

        Catch exCrypto As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", exCrypto.Message)
            Return Nothing
        Catch exFile As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", exFile.Message)
            Return Nothing
        Finally
            If fsOut IsNot Nothing Then fsOut.Close()
        End Try

    End Function

    Public Sub EncryptActFile(ByVal value As String, ByVal resFile As String)
        Try

            Dim fsOut As FileStream = File.Open(resFile, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
            'TDES para encriptacion
            'Crea el stream y lo cabecea con la clave y el iv
            'Se le pasa como parámetro todo lo necesario para el TDES a partir de la variable de clase
            Dim csEncrypted As CryptoStream = New CryptoStream(fsOut, New TripleDESCryptoServiceProvider().CreateEncryptor(Me.TripleDes.Key, Me.TripleDes.IV), CryptoStreamMode.Write)
            Dim swEncrypted As StreamWriter = New StreamWriter(csEncrypted)
            swEncrypted.Write(value)
            swEncrypted.Close()
            csEncrypted.Close()
            fsOut.Close()

        Catch exCrypto As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", exCrypto.Message)
            Exit Sub
        Catch exFile As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", exFile.Message)
            Exit Sub
        End Try

    End Sub

    Public Function DecryptAct(ByVal actFile As String) As String
        Try

            Dim act As String = String.Empty

            Dim fsOut As FileStream = File.Open(actFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
            'Crea el stream y lo cabecea con la clave y el iv
            'Se le pasa como parámetro todo lo necesario para el TDES a partir de la variable de clase
            Dim csEncrypted As CryptoStream = New CryptoStream(fsOut, New TripleDESCryptoServiceProvider().CreateDecryptor(Me.TripleDes.Key, Me.TripleDes.IV), CryptoStreamMode.Read)

            Dim srEncrypted As StreamReader = New IO.StreamReader(csEncrypted)
            Dim actLine As String = srEncrypted.ReadLine
            act = actLine
            srEncrypted.Close()
            csEncrypted.Close()
            fsOut.Close()

            Return act
        Catch exCrypto As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", exCrypto.Message)
            Return Nothing
        Catch exFile As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", exFile.Message)
            Return Nothing
        End Try
    End Function

End Class
