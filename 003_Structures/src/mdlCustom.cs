/*
 * Defines the fixed-layout message types, and the enums they carry, whose byte images are
 * exchanged between the two programs. Every struct uses sequential layout with one-byte packing,
 * so its bytes are its fields laid end to end in declaration order with no gaps. Text fields are
 * stored as fixed-size ASCII byte arrays behind string properties. Setters pad or cut each string
 * to the exact array size, and getters pass the bytes to ClassLibrary.mdlCommon.Byte2String.
 * LoginResponse, FileAttrbs, FileContent and NoFiles carry an eProduct tag, and SBSRegistry
 * carries an eSBS.
 */
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using ClassLibrary;
using ClientServer;
using System.Net;

namespace Structures
{
    // Theses are the structures that will be sent across the net work between Ralnebex Diet Communicator Service and
    // Ralnebex Dealer suite.
    // The parameters must be tagged with the appropriate MarshalAs attribute
    // for the structures to be converted and passed across
    public static class mdlCustom
    {

        /// <summary>
        /// The ushort base makes each code two bytes. The values are not contiguous (1, 11 to 13,
        /// 21, 31), so casting a received number that is not listed gives an unnamed enum value
        /// rather than an error.
        /// </summary>
        public enum MessageCodes : ushort
        {
            Login = 1,
#pragma warning disable 1591
            FileSync = 11,
            SentAllFiles = 12,
            NoFiles = 13,
            SBSRegistry = 21,
            Profile=31,
#pragma warning restore 1591
        }

        /// <summary>
        /// The byte base makes an eSBS field one byte wide. Because 0 has no name, a
        /// default-initialized SBSRegistry holds an unnamed value.
        /// </summary>
        public enum eSBS : byte
        {
#pragma warning disable 1591
            SBS1 = 1,
            SBS2 = 2,
            SBS3 = 3,
#pragma warning restore 1591
        }

        public enum eProduct : short
        {
            /// <summary>
            /// Implicit values count on from -1: Error is 0, RALNEBEXDiet 1, RALNEBEXDealer 2, NEST
            /// 3 and NOW 4, while NONE is set to 99. The short base makes every Product field two
            /// bytes, and a zeroed struct reads as Error.
            /// </summary>
            Unknown = -1, Error, RALNEBEXDiet, RALNEBEXDealer, NEST, NOW, NONE = 99
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct LoginRequest
        {
            /// <summary>
            /// Field for the <see cref = "ClientCode" /> property.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            private byte[] _ClientCode;

            /// <summary>
            /// Key that identifies the client from across the communication channel
            /// and provides a layer of security
            /// </summary>
            public string ClientCode
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_ClientCode);
                }
                set
                {
                    // PadRight(16) guarantees more than 15 characters, so Remove(15) always leaves
                    // exactly 15. For example, "AB12" becomes "AB12" plus 11 spaces, and a
                    // 20-character code keeps its first 15. ASCII then yields 15 bytes, matching
                    // SizeConst, because an embedded array of any other length fails to marshal. A
                    // null value throws here, and non-ASCII characters become '?'.
                    _ClientCode = Encoding.ASCII.GetBytes(value.PadRight(16).Remove(15));
                }
            }
            public override string ToString()
            {
                return ClientCode;
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct LoginResponse
        {

            /// <summary>
            /// With one-byte packing, the struct occupies 15 + 50 + 2 + 50 + 500 = 617 bytes in
            /// this field order.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 15)]
            private byte[] _ClientCode;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)]
            private byte[] _ClientName;
            public eProduct Product;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)]
            private byte[] _ExeName;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 500)]
            private byte[] _DestnPath;

            public string ClientCode
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_ClientCode);
                }
                set
                {
                    // This setter follows the same fit-to-15 rule as LoginRequest.ClientCode.
                    _ClientCode = Encoding.ASCII.GetBytes(value.PadRight(16).Remove(15));
                }
            }
            /// <summary>
            /// Client Name of the client that is trying to login
            /// </summary>
            public string ClientName
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_ClientName);
                }
                set
                {
                    // Padding to 51 and cutting at 50 yields exactly 50 ASCII bytes, so longer
                    // names are truncated without error.
                    _ClientName = Encoding.ASCII.GetBytes(value.PadRight(51).Remove(50));
                }
            }
            public string ExeName
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_ExeName);
                }
                set
                {
                    _ExeName = Encoding.ASCII.GetBytes(value.PadRight(51).Remove(50));
                }
            }
            public string DestnPath
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_DestnPath);
                }
                set
                {
                    // The same pattern is applied at 500, so a path longer than 500 characters
                    // loses its tail.
                    _DestnPath = Encoding.ASCII.GetBytes(value.PadRight(501).Remove(500));
                }
            }
            public override string ToString()
            {
                StringBuilder buffer = new StringBuilder();
                // The fields are comma-joined in layout order, with Product shown by its enum
                // name. Commas inside values are not escaped.
                buffer.Append(ClientCode).Append(",").Append(ClientName).Append(",").Append(Product.ToString()).Append(",");
                buffer.Append(ExeName).Append(",").Append(DestnPath);
                return buffer.ToString();
            }

        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct FileAttrbs
        {
            /// <summary>
            /// Data must hold exactly 10 entries even when fewer are used, because an array of any
            /// other length fails to marshal.
            /// </summary>
            public const int cNOOFRECS = 10;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = cNOOFRECS)]
            public FileAttrb[] Data;
            public eProduct Product;
            /// <summary>
            /// Recs gives the number of Data entries in use. ToString reads Data[0] through
            /// Data[Recs-1], so it needs Recs within 0 to 10 and a non-null Data. A value of zero
            /// or less prints only the header line.
            /// </summary>
            public short Recs;

            public override string ToString()
            {
                StringBuilder buffer = new StringBuilder();
                buffer.Append(Product.ToString()).Append(",").AppendLine(Recs.ToString());
                for (int x = 0; x < Recs; x++)
                    buffer.Append("      ").AppendLine(Data[x].ToString());
                return buffer.ToString();
            }
        }

        [Serializable]
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct FileAttrb
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)]
            private byte[] _FileName;
            /// <summary>
            /// The version is held as a 32-bit number that is shown in dotted form.
            /// </summary>
            public uint _Version;
            public int _ModfDate;

            public string FileName
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_FileName);
                }
                set
                {
                    _FileName = Encoding.ASCII.GetBytes(value.PadRight(51).Remove(50));
                }
            }
            public string Version
            {
                get
                {
                    // IPAddress formats the value's four bytes as four dot-separated numbers.
                    return new IPAddress(_Version).ToString();
                }
                set
                {
                    // The dotted text is packed into the uint by
                    // ClientServer.mdlCommon.GetIPAddress and read back through IPAddress in the
                    // getter.
                    _Version = ClientServer.mdlCommon.GetIPAddress(value);
                }
            }
            public DateTime ModfDate
            {
                get
                {
                    // The date is stored as an int count of seconds, converted by the ClassLibrary
                    // helpers in both directions, so the 32-bit int bounds the range of dates it
                    // can represent.
                    return ClassLibrary.mdlCommon.SecondsFrom1980ToDt(_ModfDate);
                }
                set
                {
                    _ModfDate = ClassLibrary.mdlCommon.SecondsFrom1980(value);
                }
            }

            public override string ToString()
            {
                StringBuilder buffer = new StringBuilder();
                // The date uses a two-digit year and a month abbreviation from the current
                // culture. AppendLine ends the record with a newline.
                buffer.Append(FileName).Append(",").Append(Version).Append(",").AppendLine(ModfDate.ToString("dd-MMM-yy HH:mm:ss"));
                return buffer.ToString();
            }

        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct FileContent
        {
            /// <summary>
            /// With one-byte packing, the struct occupies 50 + 8000 + 4 + 4 + 2 + 2 + 1 = 8063
            /// bytes.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 50)]
            private byte[] _FileName;
            /// <summary>
            /// The array a always takes 8000 bytes in the layout, and it must have exactly that
            /// length to marshal.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8000)]
            public byte[] a;
            public int SeqNo;
            public uint FileSize;
            public short NoOfBytes;
            public eProduct Product;
            /// <summary>
            /// Storing the flag as a byte fixes its wire size at one byte, whatever bool marshaling
            /// would choose.
            /// </summary>
            private byte _DownloadComplete;

            public string FileName
            {
                get
                {
                    return ClassLibrary.mdlCommon.Byte2String(_FileName);
                }
                set
                {
                    _FileName = Encoding.ASCII.GetBytes(value.PadRight(51).Remove(50));
                }
            }
            public bool DownloadComplete
            {
                get
                {
                    // Only a stored value of exactly 1 reads as true. Any other byte, such as 2 or
                    // 255, reads as false.
                    return _DownloadComplete == 1;
                }
                set
                {
                    if (value)
                        _DownloadComplete = 1;
                    else
                        _DownloadComplete = 0;
                }
            }

            public override string ToString()
            {
                StringBuilder buffer = new StringBuilder();
                buffer.Append(FileName).Append(",").Append(SeqNo).Append(",").Append(FileSize).Append(",").Append(NoOfBytes).Append(",");
                // The raw flag byte is printed as a number, so the output shows 0 or 1 rather than
                // True or False.
                buffer.Append(Product.ToString()).Append(",").Append(_DownloadComplete);
                return buffer.ToString();
            }

        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct NoFiles
        {
            /// <summary>
            /// The entire payload is this two-byte product tag.
            /// </summary>
            public eProduct Product;

            public override string ToString()
            {
                return Product.ToString();
            }
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        public struct SBSRegistry
        {
            /// <summary>
            /// The entire payload is this one-byte eSBS value.
            /// </summary>
            public eSBS SBS;


            public override string ToString()
            {
                return SBS.ToString();
            }
        }

    }
}
