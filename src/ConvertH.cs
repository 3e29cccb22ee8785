/// <summary>
/// Converts an int into an uppercase hexadecimal string prefixed with "0x", collecting digits least
/// significant first by repeated division by 16 and prepending each one.
/// </summary>
class ConvertH
{
    public static string ToHexString(int number)
    {
        string hexString = null;
        if (0 == number)
            return "0x0";
        if (number != 0) {
            int end;
            int mod;
            do {
                // Dividing as unsigned gives a negative number the digits of its two's complement.
                mod = (int)((uint)number / 16);
                // end is the remainder of this step: for 255 the steps give 15 and 15, producing
                // "0xFF".
                end = number - mod * 16;
                number = mod;
                if (end < 10)
                {
                    hexString = end + hexString;
                }
                else
                {
                    // Adding 55 maps 10 to 15 onto 'A' to 'F'.
                    hexString = (char)(end + 55) + hexString;
                }
            }
            while (mod > 0);
        }
        return "0x" + hexString;
    }
}
