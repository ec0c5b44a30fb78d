/*
 * Converts between the text and byte forms used for terminal messages. Hex strings become byte
 * arrays, received bytes become receipt text through a lookup table, and strings become plain
 * ASCII bytes. The table maps byte values to strings: mostly the printable ASCII range, with some
 * codes replaced by German umlauts and ß. Because toASCII uses the standard ASCII encoding and
 * ignores the table, toText and toASCII do not undo each other. The class keeps no state besides
 * that fixed table, so its methods can be called in any order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ZVT
{
    class Converter
    {
        /// <summary>
        /// Reads the input as pairs of hex digits, each pair giving one byte, so "067000" becomes {
        /// 0x06, 0x70, 0x00 }; upper and lower case digits both parse.
        /// </summary>
        public Byte[] toByte(string pInput) //String to byte
        {
            // The length is half the character count, rounded down; an empty string gives an empty
            // array and the loop body never runs.
            byte[] values = new byte[pInput.Count() / 2];

            int i = 0;
            // c marks the start of each pair while i counts bytes, so i always equals c / 2. With
            // an odd count such as 5, c reaches 4, Substring(4, 2) reaches past the end, and
            // ArgumentOutOfRangeException is thrown.
            for (int c = 0; c <= pInput.Count() - 1; c = c + 2)
            {
                // Convert.ToByte with base 16 throws FormatException for a pair that is not hex,
                // such as "0G", so no partial array is returned; a null pInput fails earlier, at
                // Count().
                values[i] = Convert.ToByte(pInput.Substring(c, 2), 16);
                i++;
            }
            return values;
        }
        /// <summary>
        /// Maps a byte value (ID) to the string toText emits for it. IDs run from 32 through 127
        /// without gaps, then 129, 132 and 142; each ID occurs once, so one byte adds at most one
        /// string. Most entries match ASCII, but 91 to 93 give Ä Ö Ü, 123 to 126 give ä ö ü ß, 127
        /// gives A, and 129, 132 and 142 give ü, ä and Ä again. Bytes below 32, such as 0x0A, and
        /// every other value from 128 up have no entry.
        /// </summary>
        private List<ZVTCharactersetASCII> ASCII = new List<ZVTCharactersetASCII>
        {
            new ZVTCharactersetASCII
            {
                // toText searches the entries linearly and IDs are unique, so the order of entries
                // has no effect on the result; only the ID values matter.
                ID = 32,
                C = " "
            },
            new ZVTCharactersetASCII
            {
                ID = 33,
                C = "!"
            },
            new ZVTCharactersetASCII
            {
                ID = 34,
                C = "\""
            },
            new ZVTCharactersetASCII
            {
                ID = 35,
                C = "#"
            },
            new ZVTCharactersetASCII
            {
                ID = 36,
                C = "$"
            },
            new ZVTCharactersetASCII
            {
                ID = 37,
                C = "%"
            },
            new ZVTCharactersetASCII
            {
                ID = 38,
                C = "&"
            },
            new ZVTCharactersetASCII
            {
                ID = 39,
                C = "'"
            },
            new ZVTCharactersetASCII
            {
                ID = 40,
                C = "("
            },
            new ZVTCharactersetASCII
            {
                ID = 41,
                C = ")"
            },
            new ZVTCharactersetASCII
            {
                ID = 42,
                C = "*"
            },
            new ZVTCharactersetASCII
            {
                ID = 43,
                C = "+"
            },
            new ZVTCharactersetASCII
            {
                ID = 44,
                C = ","
            },
            new ZVTCharactersetASCII
            {
                ID = 45,
                C = "-"
            },
            new ZVTCharactersetASCII
            {
                ID = 46,
                C = "."
            },
            new ZVTCharactersetASCII
            {
                ID = 47,
                C = "/"
            },
            new ZVTCharactersetASCII
            {
                ID = 48,
                C = "0"
            },
            new ZVTCharactersetASCII
            {
                ID = 49,
                C = "1"
            },
            new ZVTCharactersetASCII
            {
                ID = 50,
                C = "2"
            },
            new ZVTCharactersetASCII
            {
                ID = 51,
                C = "3"
            },
            new ZVTCharactersetASCII
            {
                ID = 52,
                C = "4"
            },
            new ZVTCharactersetASCII
            {
                ID = 53,
                C = "5"
            },
            new ZVTCharactersetASCII
            {
                ID = 54,
                C = "6"
            },
            new ZVTCharactersetASCII
            {
                ID = 55,
                C = "7"
            },
            new ZVTCharactersetASCII
            {
                ID = 56,
                C = "8"
            },
            new ZVTCharactersetASCII
            {
                ID = 57,
                C = "9"
            },
            new ZVTCharactersetASCII
            {
                ID = 58,
                C = ":"
            },
            new ZVTCharactersetASCII
            {
                ID = 59,
                C = ";"
            },
            new ZVTCharactersetASCII
            {
                ID = 60,
                C = "<"
            },
            new ZVTCharactersetASCII
            {
                ID = 61,
                C = "="
            },
            new ZVTCharactersetASCII
            {
                ID = 62,
                C = ">"
            },
            new ZVTCharactersetASCII
            {
                ID = 63,
                C = "?"
            },
            new ZVTCharactersetASCII
            {
                ID = 64,
                C = "@"
            },
            new ZVTCharactersetASCII
            {
                ID = 65,
                C = "A"
            },
            new ZVTCharactersetASCII
            {
                ID = 66,
                C = "B"
            },
            new ZVTCharactersetASCII
            {
                ID = 67,
                C = "C"
            },
            new ZVTCharactersetASCII
            {
                ID = 68,
                C = "D"
            },
            new ZVTCharactersetASCII
            {
                ID = 69,
                C = "E"
            },
            new ZVTCharactersetASCII
            {
                ID = 70,
                C = "F"
            },
            new ZVTCharactersetASCII
            {
                ID = 71,
                C = "G"
            },
            new ZVTCharactersetASCII
            {
                ID = 72,
                C = "H"
            },
            new ZVTCharactersetASCII
            {
                ID = 73,
                C = "I"
            },
            new ZVTCharactersetASCII
            {
                ID = 74,
                C = "J"
            },
            new ZVTCharactersetASCII
            {
                ID = 75,
                C = "K"
            },
            new ZVTCharactersetASCII
            {
                ID = 76,
                C = "L"
            },
            new ZVTCharactersetASCII
            {
                ID = 77,
                C = "M"
            },
            new ZVTCharactersetASCII
            {
                ID = 78,
                C = "N"
            },
            new ZVTCharactersetASCII
            {
                ID = 79,
                C = "O"
            },
            new ZVTCharactersetASCII
            {
                ID = 80,
                C = "P"
            },
            new ZVTCharactersetASCII
            {
                ID = 81,
                C = "Q"
            },
            new ZVTCharactersetASCII
            {
                ID = 82,
                C = "R"
            },
            new ZVTCharactersetASCII
            {
                ID = 83,
                C = "S"
            },
            new ZVTCharactersetASCII
            {
                ID = 84,
                C = "T"
            },
            new ZVTCharactersetASCII
            {
                ID = 85,
                C = "U"
            },
            new ZVTCharactersetASCII
            {
                ID = 86,
                C = "V"
            },
            new ZVTCharactersetASCII
            {
                ID = 87,
                C = "W"
            },
            new ZVTCharactersetASCII
            {
                ID = 88,
                C = "X"
            },
            new ZVTCharactersetASCII
            {
                ID = 89,
                C = "Y"
            },
            new ZVTCharactersetASCII
            {
                ID = 90,
                C = "Z"
            },
            new ZVTCharactersetASCII
            {
                ID = 91,
                C = "Ä"
            },
            new ZVTCharactersetASCII
            {
                ID = 92,
                C = "Ö"
            },
            new ZVTCharactersetASCII
            {
                ID = 93,
                C = "Ü"
            },
            new ZVTCharactersetASCII
            {
                ID = 94,
                C = "^"
            },
            new ZVTCharactersetASCII
            {
                ID = 95,
                C = "_"
            },
            new ZVTCharactersetASCII
            {
                ID = 96,
                C = "`"
            },
            new ZVTCharactersetASCII
            {
                ID = 97,
                C = "a"
            },
            new ZVTCharactersetASCII
            {
                ID = 98,
                C = "b"
            },
            new ZVTCharactersetASCII
            {
                ID = 99,
                C = "c"
            },
            new ZVTCharactersetASCII
            {
                ID = 100,
                C = "d"
            },
            new ZVTCharactersetASCII
            {
                ID = 101,
                C = "e"
            },
            new ZVTCharactersetASCII
            {
                ID = 102,
                C = "f"
            },
            new ZVTCharactersetASCII
            {
                ID = 103,
                C = "g"
            },
            new ZVTCharactersetASCII
            {
                ID = 104,
                C = "h"
            },
            new ZVTCharactersetASCII
            {
                ID = 105,
                C = "i"
            },
            new ZVTCharactersetASCII
            {
                ID = 106,
                C = "j"
            },
            new ZVTCharactersetASCII
            {
                ID = 107,
                C = "k"
            },
            new ZVTCharactersetASCII
            {
                ID = 108,
                C = "l"
            },
            new ZVTCharactersetASCII
            {
                ID = 109,
                C = "m"
            },
            new ZVTCharactersetASCII
            {
                ID = 110,
                C = "n"
            },
            new ZVTCharactersetASCII
            {
                ID = 111,
                C = "o"
            },
            new ZVTCharactersetASCII
            {
                ID = 112,
                C = "p"
            },
            new ZVTCharactersetASCII
            {
                ID = 113,
                C = "q"
            },
            new ZVTCharactersetASCII
            {
                ID = 114,
                C = "r"
            },
            new ZVTCharactersetASCII
            {
                ID = 115,
                C = "s"
            },
            new ZVTCharactersetASCII
            {
                ID = 116,
                C = "t"
            },
            new ZVTCharactersetASCII
            {
                ID = 117,
                C = "u"
            },
            new ZVTCharactersetASCII
            {
                ID = 118,
                C = "v"
            },
            new ZVTCharactersetASCII
            {
                ID = 119,
                C = "w"
            },
            new ZVTCharactersetASCII
            {
                ID = 120,
                C = "x"
            },
            new ZVTCharactersetASCII
            {
                ID = 121,
                C = "y"
            },
            new ZVTCharactersetASCII
            {
                ID = 122,
                C = "z"
            },
            new ZVTCharactersetASCII
            {
                ID = 123,
                C = "ä"
            },
            new ZVTCharactersetASCII
            {
                ID = 124,
                C = "ö"
            },
            new ZVTCharactersetASCII
            {
                ID = 125,
                C = "ü"
            },
            new ZVTCharactersetASCII
            {
                ID = 126,
                C = "ß"
            },
            new ZVTCharactersetASCII
            {
                ID = 127,
                C = "A"
            },
            new ZVTCharactersetASCII
            {
                ID = 129,
                C = "ü"
            },
            new ZVTCharactersetASCII
            {
                ID = 132,
                C = "ä"
            },
            new ZVTCharactersetASCII
            {
                ID = 142,
                C = "Ä"
            }
        };
        /// <summary>
        /// Builds receipt text one byte at a time by scanning the whole table per byte, so cost is
        /// input length times table size. Bytes with no entry add nothing; a line of 0x41 0x5B
        /// becomes "AÄ".
        /// </summary>
        public string toText(byte[] pInput) //Byte to string
        {
            // Starts empty, so an empty input, or one whose bytes all lack entries, returns an
            // empty string rather than null.
            string value = "";
            // Bytes are handled strictly in input order, so the text keeps the byte order of the
            // record; a null pInput throws at pInput.Length.
            for (int i = 0; i < pInput.Length; i++)
            {
                // The inner loop does not stop at the first match, but because IDs are unique it
                // still appends at most once per byte.
                for (int y = 0; y < ASCII.Count; y++)
                {
                    // Several bytes can give the same text: 0x84 (132) and 0x7B (123) both match
                    // an ä entry, so the mapping cannot be reversed.
                    if (ASCII[y].ID == pInput[i])
                    {
                        // Trace: bytes 0x48 0x0A 0x69 give "H", then nothing for 0x0A, then "i",
                        // so the result is "Hi" and control bytes inside a record are dropped.
                        value += ASCII[y].C;
                    }
                }
            }
            // The result holds only mapped characters, so it can be shorter than pInput.
            return value;
        }
        /// <summary>
        /// Unlike toText this ignores the table and uses Encoding.ASCII, which encodes characters
        /// above 127 as '?' (0x3F), so "Ä" becomes 0x3F rather than 91 or 142.
        /// </summary>
        public byte[] toASCII(string pInput) //String to ASCII bytes
        {
            // A null pInput makes GetBytes throw ArgumentNullException.
            return Encoding.ASCII.GetBytes(pInput);
        }
    }
}
