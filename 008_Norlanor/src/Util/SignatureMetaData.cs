using System;

namespace Norlanor.Util
{
    public class SignatureMetaData
    {
        public bool WasFlipped = false;
        public int Width = 0;
        public int Height = 0;

        public SignatureMetaData(string signatureData)
        {
            //First char is a flag, 1 = flipped
            //Second and Third chars hold the width (base36 encoded)
            //Fourth and Fifth chars hold the height (also base36)

            if (string.IsNullOrEmpty(signatureData) || signatureData.Length < 5)
                return;

            // Any first character other than "1" means not flipped.
            if (signatureData.Substring(0, 1).Equals("1"))
                WasFlipped = true;
            Width = (int)Base36Util.Decode(signatureData.Substring(1, 2));
            Height = (int)Base36Util.Decode(signatureData.Substring(3, 2));
        }
    }
}
