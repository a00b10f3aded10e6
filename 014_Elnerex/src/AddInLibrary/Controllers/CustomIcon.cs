using System;
using System.IO;
using System.Security.Cryptography;

namespace Elnerex.AddInLibrary.Controllers
{
    static class CustomIcon
    {
        /// <summary>
        /// A custom icon is known by its image: the signature is the image's SHA-1, so the same
        /// image gives the same icon.
        /// </summary>
        internal static string Signature(Stream image)
        {
            if (image.CanSeek)
                image.Position = 0;
            using (var sha = SHA1.Create())
                return BitConverter.ToString(sha.ComputeHash(image)).Replace("-", string.Empty);
        }
    }
}
