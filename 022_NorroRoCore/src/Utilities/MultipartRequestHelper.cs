/*
 * Helpers for multipart form requests. GetBoundary takes the boundary from a Content-Type header
 * and caps its length, and IsMultipartContentType screens the raw header. The two disposition
 * tests sort each section into a plain field or a file.
 */
using Microsoft.Net.Http.Headers;
using System.IO;

namespace NorroRo.Core.Utilities
{
    public static class MultipartRequestHelper
    {
        // Content-Type: multipart/form-data; boundary="----WebKitFormBoundarymx2fSWqWSd0OxQqq"
        // The spec at https://tools.ietf.org/html/rfc2046#section-5.1 states that 70 characters is a reasonable limit.
        public static string GetBoundary(MediaTypeHeaderValue contentType, int lengthLimit)
        {
            // Quotes are stripped before the checks, so the cap applies to the bare boundary. With
            // lengthLimit 70, a 71-character boundary throws.
            var boundary = HeaderUtilities.RemoveQuotes(contentType.Boundary).Value;

            if (string.IsNullOrWhiteSpace(boundary))
            {
                throw new InvalidDataException("Missing content-type boundary.");
            }

            if (boundary.Length > lengthLimit)
            {
                throw new InvalidDataException(
                    $"Multipart boundary length limit {lengthLimit} exceeded.");
            }

            return boundary;
        }

        public static bool IsMultipartContentType(string? contentType)
        {
            // This is a case-insensitive substring test, so "Multipart/mixed" passes. A null or
            // empty value returns false.
            return !string.IsNullOrEmpty(contentType)
                   && contentType.IndexOf("multipart/", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// For a non-null form-data disposition, this and HasFileContentDisposition always give
        /// opposite answers, decided by whether either filename parameter is non-empty. A null
        /// disposition, or any other type, makes both return false.
        /// </summary>
        public static bool HasFormDataContentDisposition(ContentDispositionHeaderValue? contentDisposition)
        {
            // Content-Disposition: form-data; name="key";
            return contentDisposition != null
                   && contentDisposition.DispositionType.Equals("form-data")
                   && string.IsNullOrEmpty(contentDisposition.FileName.Value)
                   && string.IsNullOrEmpty(contentDisposition.FileNameStar.Value);
        }

        public static bool HasFileContentDisposition(ContentDispositionHeaderValue? contentDisposition)
        {
            // Content-Disposition: form-data; name="myfile1"; filename="Misc 002.jpg"
            return contentDisposition != null
                   && contentDisposition.DispositionType.Equals("form-data")
                   && (!string.IsNullOrEmpty(contentDisposition.FileName.Value)
                       || !string.IsNullOrEmpty(contentDisposition.FileNameStar.Value));
        }
    }
}
