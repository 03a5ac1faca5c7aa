/*
 * Decrypts and encrypts login data with RSA, using the private key of a certificate embedded as
 * Base64 PFX data. Each public method loads that certificate again through GetCertificateAsync,
 * takes its RSA private key and uses PKCS#1 v1.5 padding. Conversion runs between Base64 text and
 * UTF-8 strings. Any exception inside those methods is caught and returned as null, so callers
 * must test for null rather than catch errors.
 */
using NorroRo.Common;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;

namespace NorroRo.Core.Services;

public class LoginEncryptService : BaseService
{
    //Public key: 
    public const string PublicKey = @"MIIBojANBgkqhkiG9w0BAQEFAAOCAY8AMIIBigKCAYEAxj53bLnkQpFs2rgQ2QS30jnaFWZZmohw17/ORRcYvUmaBq2gmWLexiWHNnP9D+bpU+mEOH+EqGQZVGC4JxEc9mbVNhulOCkFH+KYNMkwmzVl496YMTWHlAyZFVTWhT+C7oRE5oiimBATn2CIO2gZiIJ9QOsEG9Q8mmJDBDNoexbS/1lB7+CY4QFVFN9DGRH1t94uNNzPZMdFyjq/5hdZZhVz5av7ATNekZwAZFj3AZhakH5tecqxAxSxLLMFbHaaF/zWhkkB4lqmU6cqQJtuesP+6qVMqtW2JPA2Y1mb5hh0+c5ioEQP+P05kIxBnV8MC7TiVs+Jxj6MlZvrH+99xtiDB3Lju5fiVtwySiujgwEk6cqCEQtAdQ3FmRpCgXzrABTzmm1yLbHlziOhsY+OGXRg1jvmWtMIhVlCs2qVoahWKbLaVjIWancRviHOewP53x+0J1RdFoJAP/h34LmX XHUHvGa+LxQaZal6Vm7eBJw7wvNVuzj4qOe9sLv/obp9AgMBAAE=";

    //Certificate
    private readonly string Certificate_Base64 = "<certificate-pfx-base64>";

    //Private key: 
    private readonly string PrivateKey = "<private-key-base64>";
    /// <summary>
    /// Constructor: defined empty to avoid calling services.Add() in Startup.cs
    /// </summary>
    public LoginEncryptService()
    {

    }

    /// <summary>
    /// Deserialice Json Encrytpter request.
    /// </summary>
    /// <returns>Deserialize Json with structure SecurityWrapperModel.</returns>
    public string GetJsonAutentication(NorroRo.Common.SecurityWrapperModel wrapperJson)
    {
        try
        {
            // The certificate and RSA key are disposed when the method returns, so a fresh pair is
            // built on every call.
            using var certificate = GetCertificateAsync();
            using var rsa = certificate.GetRSAPrivateKey();
            // EncryptedMessageJson must be Base64 text; the decrypted bytes are read as UTF-8 and
            // returned as the request JSON.
            var decrypted = Encoding.UTF8.GetString(rsa.Decrypt(Convert.FromBase64String(wrapperJson.EncryptedMessageJson), System.Security.Cryptography.RSAEncryptionPadding.Pkcs1));

            return decrypted;
        }
        catch
        {
            return null;
        }        
    }

    /// <summary>
    /// Get certificate convert to object X509Certificate
    /// </summary>
    /// <returns>Certificate object X509Certificate.</returns>
    private X509Certificate2 GetCertificateAsync()
    {
        var certificate_Base64 = Certificate_Base64;
        var certificate_as_bytes = Convert.FromBase64String(certificate_Base64);

        var collectionCertificate = new X509Certificate2Collection();
        // Only the first certificate in the imported collection is used, so the PFX must list the
        // one holding the private key first; otherwise GetRSAPrivateKey yields no key and the
        // caller returns null.
        collectionCertificate.Import(certificate_as_bytes, "<certificate-password>", X509KeyStorageFlags.MachineKeySet);

        return collectionCertificate[0];
    }

    /// <summary>
    /// Get password decrypted
    /// </summary>
    /// <returns>Password.</returns>
    public string GetPasswordEncrypted(string encrypted_password)
    {
        try
        {
            using var certificate = GetCertificateAsync();

            var encrypted_as_bytes = Convert.FromBase64String(encrypted_password);

            using var rsa = certificate.GetRSAPrivateKey();
            var decrypted = rsa.Decrypt(encrypted_as_bytes, System.Security.Cryptography.RSAEncryptionPadding.Pkcs1);
            // This Base64 round trip leaves the decrypted bytes unchanged before they are read as
            // UTF-8.
            var decrypted_base64 = Convert.FromBase64String(Convert.ToBase64String(decrypted));

            var password = Encoding.UTF8.GetString(decrypted_base64);

            return password;

        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Set password encrypted
    /// </summary>
    /// <returns>encrypted Password</returns>
    public string SetPasswordEncrypted(string plain_password)
    {
        try
        {
            using var certificate = GetCertificateAsync();
            using var rsa = certificate.GetRSAPrivateKey();

            var plain_password_bytes = Encoding.UTF8.GetBytes(plain_password);
            // Output from here can be read back by GetPasswordEncrypted, since both use the same
            // key and padding; a UTF-8 password longer than the key's PKCS#1 limit throws and
            // yields null.
            var encrypted_password = rsa.Encrypt(plain_password_bytes, System.Security.Cryptography.RSAEncryptionPadding.Pkcs1);

            return Convert.ToBase64String(encrypted_password);

        }
        catch
        {
            return null;
        }
    }

}
