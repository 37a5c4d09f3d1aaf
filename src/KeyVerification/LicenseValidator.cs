/*
 * Decrypts an embedded resource into a cached byte table, serves UTF-16 strings from it by byte
 * offset, and checks the assembly's public key token against values stored in that table.
 * LookupString fills the table on its first call by reading the whole manifest resource and
 * AES-decrypting it with an IV that is partly built from the token. The small wrapper methods each
 * take and return object and make one framework call, which LookupString chains together.
 * IntegrityChecker encrypts the Base64 token, using a key string and an algorithm name taken from
 * the table, and compares the result with a stored string.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using Windows.Security.Cryptography;
using Windows.Security.Cryptography.Core;
using Windows.Storage.Streams;

namespace KeyVerification
{
    internal class LicenseValidator
    {
        /// <summary>
        /// Decrypted table; a zero length means it has not been loaded yet, and the first
        /// LookupString call replaces it.
        /// </summary>
        private static byte[] stringTable;

        [MethodImpl(MethodImplOptions.NoInlining)]
        static LicenseValidator()
        {
            // Starts empty so the first LookupString call sees Length == 0 and loads the table.
            byte[] bytes = new byte[0] { };
            stringTable = bytes;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [ProtectedAttribute(typeof(ProtectedAttribute.TypeArgumentHolder<object>[]))]
        internal static string LookupString(int c)
        {
            // Decryption runs only while the table is empty, so later calls reuse the cached
            // bytes; an empty decrypted result would make each call decrypt again.
            if (stringTable.Length == 0)
            {
                Type type = ToType(typeof(LicenseValidator).TypeHandle);
                object assembly = GetAssembly(ToTypeInfo(type));

                // GetManifestResourceStream returns null for an unknown name, which the
                // BinaryReader constructor rejects with an exception.
                BinaryReader reader = new BinaryReader((Stream)OpenResourceStream(assembly, "oEJviV0c2fTi0QxsVG.rF6WYIOCUoKBK6kaaU"));
                // Rewinds to the start so the read below covers the whole stream.
                SetStreamPosition(GetBaseStream(reader), 0L);
                // Reads the full length in one call; the int cast limits this to streams under 2
                // GB.
                byte[] data = (byte[])ReadBytes2(reader, (int)GetStreamLength(GetBaseStream(reader)));

                // placeholder key
                byte[] key = new byte[32];
                // placeholder initialization vector
                byte[] iv = new byte[16];
                // The reversal happens before the token bytes are written, so it only affects the
                // even indexes that the token never overwrites.
                ReverseArray(iv);

                byte[] publicKeyToken = (byte[])ReadPublicKeyToken(GetAssemblyName(assembly));
                // An unsigned assembly yields an empty token, and the IV then keeps only the
                // values set above.
                if (publicKeyToken != null && publicKeyToken.Length > 0)
                {
                    // Token bytes 0 to 7 go to the odd IV indexes 1, 3, …, 15; for example, token
                    // byte 2 lands in iv[5].
                    iv[1] = publicKeyToken[0];
                    iv[3] = publicKeyToken[1];
                    iv[5] = publicKeyToken[2];
                    iv[7] = publicKeyToken[3];
                    iv[9] = publicKeyToken[4];
                    iv[11] = publicKeyToken[5];
                    iv[13] = publicKeyToken[6];
                    iv[15] = publicKeyToken[7];
                }

                // AES in CBC mode with PKCS7 padding; the 16-byte IV matches the AES block size,
                // and a wrong key, IV or token gives invalid padding, so Decrypt throws.
                SymmetricKeyAlgorithmProvider algorithmProvider = (SymmetricKeyAlgorithmProvider)OpenSymmetricAlgorithm("AES_CBC_PKCS7");
                CryptographicKey symmetricKey = (CryptographicKey)CreateSymmetricKey2(algorithmProvider, ToBuffer(key));
                IBuffer ivBuffer = (IBuffer)ToBuffer(iv);
                IBuffer dataBuffer = (IBuffer)ToBuffer(data);
                IBuffer decryptedBuffer = (IBuffer)DecryptBuffer(symmetricKey, dataBuffer, ivBuffer);
                byte[] result = null;
                CryptographicBuffer.CopyToByteArray(decryptedBuffer, out result);
                stringTable = result;
            }

            // Each entry is a 4-byte length in the platform's byte order followed by that many
            // bytes of UTF-16; for c = 730, the length comes from bytes 730 to 733 and the text
            // starts at 734.
            int length = ReadInt32(stringTable, c);
            // Only decoding errors are caught and turned into ""; an offset too close to the end
            // already throws in ReadInt32 above, outside this try.
            try
            {
                return (string)DecodeString(GetUnicodeEncoding(), stringTable, c + 4, length);
            }
            catch
            {
            }
            return "";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [ProtectedAttribute(typeof(ProtectedAttribute.TypeArgumentHolder<object>[]))]
        internal static string DecodeBase64Unicode(string c)
        {
            // Expects Base64 of UTF-16LE bytes, so "QQA=" gives bytes 41 00 and returns "A";
            // malformed input throws FormatException.
            byte[] buffer1 = Convert.FromBase64String(c);
            return System.Text.Encoding.Unicode.GetString(buffer1, 0, buffer1.Length);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static byte[] ComputeMd5(byte[] c)
        {
            // MD5 yields 16 bytes, which EncryptToken uses as an IV because that matches the AES
            // block size.
            IBuffer buffer = CryptographicBuffer.CreateFromByteArray(c);
            HashAlgorithmProvider provider = HashAlgorithmProvider.OpenAlgorithm(HashAlgorithmNames.
                                                                                 Md5);
            IBuffer hash = provider.HashData(buffer);
            byte[] buffer3;
            CryptographicBuffer.CopyToByteArray(hash, out buffer3);
            return buffer3;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static Type ToType(RuntimeTypeHandle c)
        {
            return Type.GetTypeFromHandle(c);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ToTypeInfo(Type c)
        {
            return c.GetTypeInfo();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAssembly(object c)
        {
            return ((TypeInfo)c).Assembly;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object OpenResourceStream(object c, object e)
        {
            // Returns null when the assembly has no resource by that name.
            return ((Assembly)c).GetManifestResourceStream((string)e);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetBaseStream(object c)
        {
            return ((BinaryReader)c).BaseStream;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void SetStreamPosition(object c, long e)
        {
            ((Stream)c).Position = e;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static long GetStreamLength(object c)
        {
            return ((Stream)c).Length;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ReadBytes2(object c, int e)
        {
            return ((BinaryReader)c).ReadBytes(e);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static void ReverseArray(object c)
        {
            Array.Reverse((Array)c);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetAssemblyName(object c)
        {
            return ((Assembly)c).GetName();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ReadPublicKeyToken(object c)
        {
            return ((AssemblyName)c).GetPublicKeyToken();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object OpenSymmetricAlgorithm(object c)
        {
            return SymmetricKeyAlgorithmProvider.OpenAlgorithm((string)c);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object ToBuffer(object c)
        {
            return CryptographicBuffer.CreateFromByteArray((byte[])c);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object CreateSymmetricKey2(object c, object e)
        {
            return ((SymmetricKeyAlgorithmProvider)c).CreateSymmetricKey((IBuffer)e);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object DecryptBuffer(object c, object e, object s)
        {
            return CryptographicEngine.Decrypt((CryptographicKey)c, (IBuffer)e, (IBuffer)s);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int ReadInt32(object c, int e)
        {
            // Throws ArgumentOutOfRangeException when fewer than four bytes remain after offset e.
            return BitConverter.ToInt32((byte[])c, e);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object GetUnicodeEncoding()
        {
            return System.Text.Encoding.Unicode;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static object DecodeString(object c, object e, int s, int x)
        {
            // x is a count of bytes, not characters, starting at byte offset s.
            return ((System.Text.Encoding)c).GetString((byte[])e, s, x);
        }

        /// <summary>
        /// The constructor ignores its argument, so the attribute carries no data; uses pass an
        /// array type of TypeArgumentHolder&lt;object&gt;.
        /// </summary>
        internal class ProtectedAttribute : Attribute
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            [ProtectedAttribute(typeof(ProtectedAttribute.TypeArgumentHolder<object>[]))]
            public ProtectedAttribute(object c)
            {
            }

            internal class TypeArgumentHolder<T>
            {
            }
        }

        internal class IntegrityChecker
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            [ProtectedAttribute(typeof(ProtectedAttribute.TypeArgumentHolder<object>[]))]
            internal static void VerifyAssemblyToken()
            {
                // Reads the token of the assembly that contains LicenseValidator, the same one
                // that LookupString decrypts with.
                Type type = typeof(LicenseValidator);
                var assembly = type.GetTypeInfo().Assembly;
                var assName = assembly.GetName();
                var publicKeyToken = assName.GetPublicKeyToken();
                // An unsigned assembly has an empty token, which encodes to "".
                string text1 = System.Convert.ToBase64String(publicKeyToken);
                // Entry at offset 730 is passed as the IV source, is hashed with MD5 in
                // EncryptToken, and so can be of any length.
                string text2 = LicenseValidator.LookupString(730);
                string a = EncryptToken(text1, text2);
                // On a mismatch the method keeps calling itself and never returns normally.
                if (a != LicenseValidator.LookupString(736))
                {
                    while (true)
                        VerifyAssemblyToken();
                }
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            [ProtectedAttribute(typeof(ProtectedAttribute.TypeArgumentHolder<object>[]))]
            internal static string EncryptToken(string c, string e)
            {
                // The plaintext is the UTF-16 bytes of the Base64 token text, not the raw token
                // bytes.
                byte[] bytes = (System.Text.Encoding.Unicode).GetBytes(c);
                byte[] buffer1 = bytes;
                // placeholder key
                byte[] objA = new byte[32];
                // The IV is the MD5 of the UTF-16 bytes of e, always 16 bytes.
                byte[] buffer2 = LicenseValidator.ComputeMd5((System.Text.Encoding.Unicode).GetBytes(e));
                // The algorithm name is read from the table at offset 744 rather than written in
                // the code.
                SymmetricKeyAlgorithmProvider algorithmProvider = SymmetricKeyAlgorithmProvider.OpenAlgorithm(LicenseValidator.LookupString(744));
                CryptographicKey symmetricKey =
                    algorithmProvider.CreateSymmetricKey(CryptographicBuffer.CreateFromByteArray(objA));
                IBuffer iv = CryptographicBuffer.CreateFromByteArray(buffer2);
                IBuffer data = CryptographicBuffer.CreateFromByteArray(buffer1);
                IBuffer buffer = CryptographicEngine.Encrypt(symmetricKey, data, iv);
                // Base64 output, so the caller can compare it as a plain string with the stored
                // value.
                return CryptographicBuffer.EncodeToBase64String(buffer);
            }
        }
    }
}
