/*
 * Converts between raw byte strings, hexadecimal text, bit strings of '0' and '1', and numbers,
 * working on the text one character at a time. Packing and unpacking BCD both go through a bit
 * string. ASCIItoBCD maps each digit to four bits with PasaHEXToBIN4 and turns each group of eight
 * bits into a character with PasaADecimal. BCDtoASCII sends each character's code through
 * PasaABinario and splits the result into two nibbles that PasaBIN4ToHEX reads. HEXToDEC and
 * DECToHEX handle whole values, and since no state is kept between calls, the methods can be
 * called in any order on one instance.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace WelmeVo.Common.Formatter
{
    /// <summary>
    /// Holds no fields; every method reads only its arguments and the results of the other methods.
    /// </summary>
    public class FormatoASCII
    {
        public FormatoASCII()
        {
        }

        /// <summary>
        /// ASCIIToBCD
        /// convierte un string ascii en un BCD valido
        /// los valores pueden ser: 0 - 9-D(igual)
        /// </summary>
        /// <param name="nBytes"> indica la cantidad de bytes a retornar
        /// si <nBytes> es mayor a la conversion del <sString> , rellena con blancos (0x00)</param>
        /// <param name="bDerecha"> true = completa a la derecha false = completa a la izq </param>
        public string ASCIItoBCD(string sString, int nBytes = 0, bool bDerecha = false)
        {
            // Every '=' becomes 'D', so it packs as the nibble 1101; BCDtoASCII later gives it
            // back as 'D', not '='.
            sString = Strings.Replace(sString, "=", "D", 1, -1, CompareMethod.Binary); 
            string cadenaBinaria;
            var longitud = (long)Strings.Len(sString);

            // Compares a floating-point half with an integer half to detect an odd length: for 3
            // characters 1.5 differs from 1, so one '0' nibble is added, at the end when bDerecha
            // is true and otherwise at the front, so that the bits split into whole bytes.
            if ((longitud / 2d) != (longitud / 2L))
            {
                if (bDerecha == true)
                {
                    sString = sString + "0";
                }
                else
                {
                    sString = "0" + sString;
                }
            }

            longitud = Strings.Len(sString);
            cadenaBinaria = "";

            // Builds one bit string at four bits per character; characters other than 0-9 and
            // uppercase A-F add no bits, because PasaHEXToBIN4 returns an empty string for them.
            for (long i = 1L; i <= longitud; i++)
            {
                string pCarHex;
                pCarHex = Strings.Mid(sString, (int)i, 1);
                cadenaBinaria = cadenaBinaria + PasaHEXToBIN4(pCarHex);
            }

            // Integer division drops any trailing bits that do not fill a whole byte.
            longitud = Strings.Len(cadenaBinaria) / 8L;
            string resultado = "";

            // Each eight-bit slice starting at i*8-7 becomes one character; for "12D4" the bits
            // 00010010 and 11010100 give the characters with codes 0x12 and 0xD4.
            for (long i = 1L; i <= longitud; i++)
            {
                resultado = resultado + Conversions.ToString(Strings.Chr((int)PasaADecimal(Strings.Mid(cadenaBinaria, (int)((i * 8L) - 7L), 8))));
            }

            var entero = Strings.Len(resultado);

            // When nBytes exceeds the packed length, NUL characters fill the gap on the same side
            // chosen for the odd nibble: "123" with nBytes 4 and bDerecha false becomes "0123",
            // which is two bytes, and then gets two NULs in front. A longer result is returned
            // uncut, and an nBytes of zero or below skips padding.
            if (nBytes > 0)
            {
                for (int Indice = entero; Indice <= nBytes - 1; Indice++)
                {
                    if (bDerecha == true)
                    {
                        resultado = resultado + "\0";
                    }
                    else
                    {
                        resultado = "\0" + resultado;
                    }
                }
            }

            return resultado;
        }

        /// <summary>
        /// BCDtoASCII
        /// Convierte un BCD en su correspondiente valor ascii
        /// </summary>
        /// <param name="sString">Cadena a convertir</param>
        /// <returns>Cadena convertida</returns>
        public string BCDtoASCII(string sString)
        {
            long entero;
            string binario;
            string hexder;
            string hexizq;
            string cadenaresultado = "";
            long total = Strings.Len(sString);

            // Each character's code becomes an 8-bit string and then two hex digits, high nibble
            // first, so the character with code 0x12 yields "12".
            for (long i = 1L; i <= total; i++)
            {
                entero = Strings.Asc(Strings.Mid(sString, (int)i, 1));
                binario = PasaABinario(entero, 8);
                hexizq = PasaBIN4ToHEX(Strings.Mid(binario, 1, 4));
                hexder = PasaBIN4ToHEX(Strings.Mid(binario, 5, 4));
                cadenaresultado = Strings.Trim(cadenaresultado + hexizq + hexder);
            }

            cadenaresultado = Strings.Trim(cadenaresultado);
            return cadenaresultado;
        }

        public string BINtoHEX(string sBinario)
        {
            var nroBinarioHex = "";
            long total = Strings.Len(sBinario);

            // Reads four bits at a time; a last group shorter than four, or any group not made
            // only of 0 and 1, matches no case and adds nothing, so "101101" gives "B".
            for (long i = 1L; i <= total; i += 4L)
            {
                nroBinarioHex = nroBinarioHex + PasaBIN4ToHEX(Strings.Mid(sBinario, (int)i, 4));
            }

            return nroBinarioHex;
        }

        public string HEXtoBIN(string sHex)
        {
            var nroHexBin = "";
            long total = Strings.Len(sHex);

            // Each hex digit expands to four bits, so "A5" gives "10100101"; lowercase digits add
            // nothing.
            for (long i = 1L; i <= total; i++)
            {
                nroHexBin = nroHexBin + PasaHEXToBIN4(Strings.Mid(sHex, (int)i, 1));
            }

            return nroHexBin;
        }

        /// <summary>
        /// ASCIIToHEX
        /// Toma una cadena de caracteres Ascii y los convierte en Hexadecimal 
        /// </summary>
        /// <param name="sAsciiData">Cadena de caracteres Ascii a convertir</param>
        /// <returns>Cadena de caracteres HEXADECIMAL</returns>
        public string ASCIIToHEX(string sAsciiData)
        {
            string Cadena;
            var CadenaResultado = "";
            long total = Strings.Len(sAsciiData);

            for (long Indice = 1L; Indice <= total; Indice++)
            {
                // Asc gives the character's code, which Conversion.Hex writes in uppercase hex.
                Cadena = Conversion.Hex(Strings.Asc(Strings.Mid(sAsciiData, (int)Indice, 1)));

                // Codes below 16 get a leading zero so that every character takes two hex digits:
                // code 10 gives "0A", and 'A' gives "41".
                if (Strings.Len(Cadena) == 1)
                {
                    Cadena = "0" + Cadena;
                }
                
                CadenaResultado = CadenaResultado + Cadena;
                Cadena = "";
            }

            return CadenaResultado;
        }

        /// <summary>
        /// HEXToASCII
        /// Convierte un HEX a su respectivo valor Ascii
        /// </summary>
        /// <param name="sHexData">HEX a convertir</param>
        /// <returns>Cadena de caracteres Ascii</returns>
        public string HEXToASCII(string sHexData)
        {
            string Cadena;
            var CadenaResultado = "";
            long total = Strings.Len(sHexData);

            // Takes two hex digits per character; an odd final digit is read alone, so "414"
            // yields 'A' followed by the character with code 4.
            for (long i = 1L; i <= total; i += 2L)
            {
                Cadena = Strings.Mid(sHexData, (int)i, 2);
                CadenaResultado = CadenaResultado + Conversions.ToString(Strings.Chr((int)HEXToDEC(Cadena)));
            }

            return CadenaResultado;
        }

        /// <summary>
        /// HEXToDEC
        /// Convierte un Hexadecimal a su valor equivalente en un Long
        /// </summary>
        /// <param name="sHexData">HEX a convertir</param>
        /// <returns>Numero Decimal Long</returns>
        public long HEXToDEC(string sHexData)
        {
            double exponencia = 1d;

            double hexValor = 0d;

            // Walks the digits from the right while the place value grows by 16 at each step: "1F"
            // gives 15*1 + 1*16 = 31. Both letter cases are accepted, and an empty string gives 0.
            for (int i = Strings.Len(sHexData); i >= 1; i--)
            {
                var cHex = Strings.Mid(sHexData, i, 1);

                if (Operators.CompareString(cHex, "0", false) >= 0
                        & Operators.CompareString(cHex, "9", false) <= 0)
                {
                    hexValor = hexValor + Conversion.Val(cHex) * exponencia;
                }
                else if (Operators.CompareString(cHex, "A", false) >= 0
                        & Operators.CompareString(cHex, "F", false) <= 0)
                {
                    hexValor = hexValor + (Strings.Asc(cHex) - 65 + 10) * exponencia;
                }
                else if (Operators.CompareString(cHex, "a", false) >= 0
                        & Operators.CompareString(cHex, "f", false) <= 0)
                {
                    hexValor = hexValor + (Strings.Asc(cHex) - 97 + 10) * exponencia;
                }
                else
                {
                    // Any other character, a space or sign included, discards the sum built so far
                    // and stops the loop, so the whole result is 0; "G1" adds 1 and then drops it
                    // at 'G'.
                    hexValor = 0d;
                    break;
                }

                exponencia = exponencia * 16d;
            }

            // The sum is kept as a double and rounded back to a long at the end.
            return (long)Math.Round(hexValor);
        }

        /// <summary>
        /// DECToHEX
        /// Convierte un numero de 4 bytes a su equivalente Hex
        /// </summary>
        /// <param name="nDecNum">Numero a convertir</param>
        /// <returns>HEXADECIMAL</returns>
        public string DECToHEX(long nDecNum, long nLenStr = 0L)
        {
            string Cadena = "";

            int RestoDiv;

            // Builds the digits from the least significant upward by remainder and division: 255
            // gives remainders 15 and 15, so "FF". Zero skips the loop and becomes "0" below.
            while (nDecNum != 0L)
            {
                RestoDiv = (int)(nDecNum % 16L);

                if (RestoDiv <= 9)
                {
                    // Chr of Asc of the digit's text is that same digit character, so a remainder
                    // of 7 writes "7".
                    Cadena = Conversions.ToString(Strings.Chr(Strings.Asc(Conversions.ToString(RestoDiv)))) + Cadena;
                }
                else
                {
                    Cadena = Conversions.ToString(Strings.Chr(65 + RestoDiv - 10)) + Cadena;
                }

                // Integer division removes the digit just written, so the next remainder is the
                // next place up.
                nDecNum = nDecNum / 16L;
            }

            if (Operators.CompareString(Cadena, "", false) == 0)
            {
                Cadena = "0";
            }

            // With a positive nLenStr, shorter results are left-padded with zeros, so 255 with a
            // width of 4 gives "00FF".
            if (nLenStr > 0L)
            {

                if (Strings.Len(Cadena) < nLenStr)
                {
                    Cadena = Cadena.PadLeft((int)nLenStr, '0');
                }
                else
                {
                    // A longer result keeps its rightmost, least significant digits, so 0x1234
                    // with a width of 2 gives "34", the value's low byte.
                    Cadena = Strings.Right(Cadena, (int)nLenStr);
                }
            }

            return Cadena;
        }

        /// <summary>
        /// PasaHEXToBIN4
        /// Convierte los caracteres equivalentes a Hexadecimal en Binario con 4 bits
        /// </summary>
        /// <param name="CarHex">Caracter a convertir</param>
        /// <returns>String de Caracteres de 4 bits binarios</returns>
        public string PasaHEXToBIN4(string CarHex)
        {
            string PasaHEXToBIN4;

            // The input is trimmed first, so " A" maps to "1010"; lowercase letters and any other
            // text return an empty string.
            switch (Strings.Trim(CarHex))
            {
                case "0":
                    {
                        PasaHEXToBIN4 = "0000";
                        break;
                    }
                case "1":
                    {
                        PasaHEXToBIN4 = "0001";
                        break;
                    }
                case "2":
                    {
                        PasaHEXToBIN4 = "0010";
                        break;
                    }
                case "3":
                    {
                        PasaHEXToBIN4 = "0011";
                        break;
                    }
                case "4":
                    {
                        PasaHEXToBIN4 = "0100";
                        break;
                    }
                case "5":
                    {
                        PasaHEXToBIN4 = "0101";
                        break;
                    }
                case "6":
                    {
                        PasaHEXToBIN4 = "0110";
                        break;
                    }
                case "7":
                    {
                        PasaHEXToBIN4 = "0111";
                        break;
                    }
                case "8":
                    {
                        PasaHEXToBIN4 = "1000";
                        break;
                    }
                case "9":
                    {
                        PasaHEXToBIN4 = "1001";
                        break;
                    }
                case "A":
                    {
                        PasaHEXToBIN4 = "1010";
                        break;
                    }
                case "B":
                    {
                        PasaHEXToBIN4 = "1011";
                        break;
                    }
                case "C":
                    {
                        PasaHEXToBIN4 = "1100";
                        break;
                    }
                case "D":
                    {
                        PasaHEXToBIN4 = "1101";
                        break;
                    }
                case "E":
                    {
                        PasaHEXToBIN4 = "1110";
                        break;
                    }
                case "F":
                    {
                        PasaHEXToBIN4 = "1111";
                        break;
                    }
                default:
                    {
                        PasaHEXToBIN4 = "";
                        break;
                    }
            }

            return PasaHEXToBIN4;
        }

        /// <summary>
        /// PasaBIN4ToHEX
        /// Convierte uns ring de 4 bits binarios al caracter equivalente en Hexadecimal
        /// </summary>
        /// <param name="Binario">String de caracteres Binarios 4 bits a convertir</param>
        /// <returns>Caracter Hexadecimal</returns>
        public string PasaBIN4ToHEX(string Binario)
        {
            string PasaBIN4ToHEX;

            // Matches the exact four-character string with no trimming; any other input, including
            // a shorter or spaced string, returns an empty string.
            switch (Binario)
            {
                case "0000":
                    {
                        PasaBIN4ToHEX = "0";
                        break;
                    }
                case "0001":
                    {
                        PasaBIN4ToHEX = "1";
                        break;
                    }
                case "0010":
                    {
                        PasaBIN4ToHEX = "2";
                        break;
                    }
                case "0011":
                    {
                        PasaBIN4ToHEX = "3";
                        break;
                    }
                case "0100":
                    {
                        PasaBIN4ToHEX = "4";
                        break;
                    }
                case "0101":
                    {
                        PasaBIN4ToHEX = "5";
                        break;
                    }
                case "0110":
                    {
                        PasaBIN4ToHEX = "6";
                        break;
                    }
                case "0111":
                    {
                        PasaBIN4ToHEX = "7";
                        break;
                    }
                case "1000":
                    {
                        PasaBIN4ToHEX = "8";
                        break;
                    }
                case "1001":
                    {
                        PasaBIN4ToHEX = "9";
                        break;
                    }
                case "1010":
                    {
                        PasaBIN4ToHEX = "A";
                        break;
                    }
                case "1011":
                    {
                        PasaBIN4ToHEX = "B";
                        break;
                    }
                case "1100":
                    {
                        PasaBIN4ToHEX = "C";
                        break;
                    }
                case "1101":
                    {
                        PasaBIN4ToHEX = "D";
                        break;
                    }
                case "1110":
                    {
                        PasaBIN4ToHEX = "E";
                        break;
                    }
                case "1111":
                    {
                        PasaBIN4ToHEX = "F";
                        break;
                    }
                default:
                    {
                        PasaBIN4ToHEX = "";
                        break;
                    }
            }

            return PasaBIN4ToHEX;
        }

        /// <summary>
        /// Writes a value of zero or more in base 2 by repeated halving, taking each remainder as
        /// the value minus twice its half, then puts the last quotient (0 or 1) in front: 18 gives
        /// "10010", which is padded to "00010010" when Longitud is 8. A result already longer than
        /// Longitud is kept whole, and zero gives "0" before padding.
        /// </summary>
        private string PasaABinario(long NroDecimal, int Longitud = 0)
        {
            long NroDecimalTmp;

            NroDecimalTmp = NroDecimal;
            var cadenaBinaria = "";

            while (NroDecimalTmp >= 2L)
            {
                var modulo = NroDecimalTmp;
                NroDecimalTmp = NroDecimalTmp / 2L;
                cadenaBinaria = Conversions.ToString(modulo - (NroDecimalTmp * 2L)) + cadenaBinaria;
            }

            cadenaBinaria = Strings.Trim(Conversions.ToString(NroDecimalTmp) + cadenaBinaria);

            if (Longitud > 0)
            {
                if (Longitud > Strings.Len(cadenaBinaria))
                {
                    int faltantes = Longitud - Strings.Len(cadenaBinaria);

                    for (int Indice = 1; Indice <= faltantes; Indice++)
                    {
                        cadenaBinaria = "0" + cadenaBinaria;
                    }
                }
            }

            return cadenaBinaria;
        }

        /// <summary>
        /// Adds 2 raised to (length minus position) for each '1', found by its 1-based position:
        /// "11010100" has 1s at positions 1, 2, 4 and 6, giving 128+64+16+4 = 212.
        /// </summary>
        private long PasaADecimal(string NroBinario)
        {
            // A string with no '1', the empty string included, returns 0 at once.
            if (Strings.InStr(1, NroBinario, "1", CompareMethod.Binary) == 0)
            {
                return 0L;
            }

            long posicion;

            long valorDecimal = 0L;

            // Trimming keeps surrounding spaces from shifting the positions that set each bit's
            // weight.
            var cadena = Strings.Trim(NroBinario);
            posicion = 0L;

            while (Strings.InStr((int)(posicion + 1L), cadena, "1", CompareMethod.Text) != 0)
            {
                posicion = Strings.InStr((int)(posicion + 1L), cadena, "1", CompareMethod.Text);
                valorDecimal = valorDecimal + Exponencial(2L, Strings.Len(cadena) - posicion);
            }

            return valorDecimal;
        }

        /// <summary>
        /// Raises Base to Exponente by repeated multiplication; an exponent of zero gives 1 here,
        /// and a negative exponent also gives 1 because the loop does not run.
        /// </summary>
        private long Exponencial(long Base, long Exponente)
        {
            if (Exponente == 0L)
                return 1L;

            long product;

            long Indice;

            product = 1L;

            for (Indice = 1L; Indice <= Exponente; Indice++)
            {
                product = product * Base;
            }

            return product;
        }
    }
}
