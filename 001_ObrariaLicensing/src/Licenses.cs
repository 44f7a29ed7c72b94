/*
 * Keeps the list of product licenses accepted on this device and stores their keys, one per line,
 * in a license file. The single instance is created on first access to Instance and loads that
 * file through ReadLicenseFile, validating each line against the serial from GetSerialNumber and
 * keeping only enabled licenses. Add validates a new key the same way and rewrites the file when
 * the list changes. CheckLicense answers whether an enabled, unexpired license exists for an
 * option. ValidateLicenseKey checks a 12-character key's checksums, unmixes it with the serial,
 * and matches the result to a known option and type.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;

namespace Obraria.Licensing
{
    public class Licenses
    {
        private const string LICENSE_FILE = "VALRARIX_ProSEM.lic";
        /// <summary>
        /// Each key character is replaced by its position in ENCARRAY2 and each serial character by
        /// its position in ENCARRAY1; all arithmetic on those positions is done modulo 35.
        /// </summary>
        private const string ENCARRAY1 = "TDESO32N75R6IHQZCXUKPF4YG8LAM9V1WJB";
        private const string ENCARRAY2 = "MTDU4YRAIFE9WLPBO36N7VHS18X5ZCQG2JK";
        /// <summary>
        /// Number of days an Eval key stays valid, counted from the date encoded in the key; see
        /// DaysRemaining.
        /// </summary>
        private const int EVALEXPIRATIONDAYS = 31;
        private static Licenses instance;

        /// <summary>
        /// The row index sets the result in ValidateLicenseKey: option = index / 2 + 1 and type =
        /// index % 2 + 1, so row 0 is ProSEM Eval and row 1 is ProSEM Full; new rows must keep that
        /// Eval, Full pairing.
        /// </summary>
        private int[][] OPTIONKEYS =
        {
            new int[] {8, 15, 30, 27, 10, 5},  // ProSEM Eval
            new int[] {7, 4, 19, 16, 17, 27}   // ProSEM Full
        };


        public string[] OptionNames = { "ProSEM" };
        public string[] OptionTypes = { "Eval", "Full" };
        public int NUMBEROFOPTIONS = 1;

        /// <summary>
        /// Only licenses that validated as enabled are added here.
        /// </summary>
        private List<ProductLicense> _LicenseList = new List<ProductLicense>();



        /// <summary>
        /// Returns the first stored license for the option that is enabled and not expired.
        /// Otherwise it returns a placeholder with option None, type None and key "None", so
        /// callers test its flags rather than null.
        /// </summary>
        public ProductLicense CheckLicense(ProductOption productOption)
        {
            ProductLicense productLicense = new ProductLicense("None", "None");
            foreach (ProductLicense license in this._LicenseList)
                if (license.productOption.Equals(productOption) &&
                    license.licenseEnabled &&
                    (license.licenseExpired == false))
                    return license;
            return productLicense;
        }

        public bool Add(string licenseKey)
        {
            return Add(licenseKey, true);
        }

        private bool Add(string licenseKey, bool writeFile)
        {
            // The serial is part of decoding, so the same key yields different decoded values on a
            // device with another serial.
            ProductLicense e = ValidateLicenseKey(licenseKey, GetSerialNumber().ToString().ToUpper());

            // An expired Eval is rejected before the list is touched, so an older license of the
            // same option stays in place.
            if (e.licenseExpired) // Expired! 
                return false;

            bool flag = false;
            // See if this license is already in the list...

            if (e.licenseEnabled)
            {
                // Compare what we have with old license contents
                foreach (ProductLicense license in _LicenseList)
                {
                    // At most one license per option is kept: the same type means a duplicate, and
                    // a different type replaces the old entry.
                    if (e.productOption.Equals(license.productOption))
                    {
                        if (e.productType.Equals(license.productType))
                        {
                            // Exists, so no need to add if the same as the old one...
                            flag = true;
                        }
                        else
                        {
                            // Can't have both Evals and Fulls, so drop the old one and add the new one...
                            _LicenseList.Remove(license);
                        }
                        // Leaving the loop right after Remove stops foreach from advancing its
                        // enumerator over a list that just changed, which would throw.
                        break;
                    }
                }
                // We didn't find it so add it to the list...
                if (!flag)
                {
                    _LicenseList.Add(e);
                    if (writeFile)
                        WriteLicenseFile();
                    return true;
                }
            }
            // Reached for keys that are invalid or not enabled and for duplicates of a stored
            // license; the file is not rewritten in these cases.
            return false;
        }

        public void ReadLicenseFile()
        {
            try
            {
                if (File.Exists(LICENSE_FILE))
                {
                    string str2;
                    using (StreamReader reader = new StreamReader(LICENSE_FILE))
                    {
                        while ((str2 = reader.ReadLine()) != null)
                        {
                            // Each stored line is validated again, so Eval keys that ran out since
                            // they were saved are dropped here. Duplicate lines are not filtered,
                            // because this path bypasses Add.
                            ProductLicense e = ValidateLicenseKey(str2, GetSerialNumber().ToString().ToUpper());
                            if (e.licenseEnabled)
                            {
                                _LicenseList.Add(e);
                            }
                        }
                    }
                    // Rewriting right after loading leaves the file holding only the keys that are
                    // still enabled.
                    WriteLicenseFile();
                }
            }
            catch
            {
                // Any exception ends the load early; licenses added before the failure stay in the
                // list.
                MessageBox.Show("License file corrupt or unreadable: " + LICENSE_FILE);
            }
        }

        private void WriteLicenseFile()
        {
            try
            {
                // The file is overwritten, not appended, so after a successful write it matches
                // _LicenseList.
                using (StreamWriter writer = new StreamWriter(LICENSE_FILE))
                {
                    foreach (ProductLicense license in this._LicenseList)
                        writer.WriteLine(license.licenseKey);
                }
            }
            catch
            {
                MessageBox.Show("License file write problem: " + LICENSE_FILE);
            }
        }

        public string GetSerialNumber()
        {
            // Off Windows CE the serial is empty. ValidateLicenseKey's serial loop then runs zero
            // times, snByteArray stays all zeros and no OPTIONKEYS row matches, so no key is
            // accepted.
            if (Environment.OSVersion.Platform == PlatformID.WinCE)
            {
                string retStr = "0000000000" + DeviceId.GetDeviceID();
                // The device ID is 20 letters, so padding with ten zeros and taking the last ten
                // characters yields the ID's last ten letters; the padding matters only for a
                // shorter ID.
                return retStr.Substring(retStr.Length - 10);
            }
            else
                return "";
        }

        public ProductLicense ValidateLicenseKey(string key, string pcid)
        {
            string productSelection = "None";
            string expireDate = "";
            ProductLicense productLicense = new ProductLicense(productSelection, expireDate);            

            try
            {
                key = key.ToUpper();
                // Check for "key" format...
                if (key.Length != 12)
                {
                    // Any length other than 12 returns the placeholder: option None, type None,
                    // not enabled.
                    return productLicense;
                }

                int counter = 0;
                // Convert key to numeric array
                int[] calcBytesToKey = new int[10];
                // Characters 0 to 9 carry data and characters 10 and 11 are checksums. A character
                // missing from ENCARRAY2 maps to -1 and still enters the sums.
                int fromEncryptedKey1 = 0, fromEncryptedKey2 = 0, mult = 0, sum = 0;
                foreach (char x in key)
                {
                    if (counter <= 9)
                    {
                        // Remove enryption from key ...
                        calcBytesToKey[counter] = ENCARRAY2.IndexOf(x);
                            
                        // Check for sum validations used later...
                        if (counter % 2 == 0)
                            mult = mult + calcBytesToKey[counter];
                        else
                            sum = sum + calcBytesToKey[counter];
                    }
                    if (counter == 10)
                        fromEncryptedKey1 = ENCARRAY2.IndexOf(x); // Get first byte key checksum for sums
                    if (counter == 11)
                        fromEncryptedKey2 = ENCARRAY2.IndexOf(x); // Get second byte key checksum for sums
                        // Runs for every character, since it sits outside the preceding if.
                        counter++;
                }

                // Check sum for key format validity...
                mult = +mult % 35; // Even bytes                
                sum = +sum % 35; // Odd bytes
                // Each total modulo 35 must equal the position of character 10 (even positions)
                // and character 11 (odd positions). Example: even values 3, 10, 20, 5 and 1 total
                // 39, and 39 % 35 = 4, so character 10 must sit at position 4 of ENCARRAY2.
                bool keyValid = ((mult==fromEncryptedKey1) && (sum==fromEncryptedKey2));
                if (!keyValid)
                    return productLicense;
                

                counter = 0;
                int max = 0;
                // Reversal arrays + dek key array + sn key arrays + misc numbers...
                int[] dekByteArray = new int[10];
                // Sized for a 10-character serial. A longer serial overruns these arrays and ends
                // in the catch below; a shorter one leaves trailing zeros.
                int[] reverseByteArray = new int[10];
                // The first six unmixed values select option and type through OPTIONKEYS, and the
                // last four hold the Eval date.
                int[] snByteArray = new int[6];
                int[] dekByteArray2 = new int[4];

                int newINTSN;
                int flipper,tmp,tmp2;


                // Convert the PC Serial Number string to a number array...
                foreach (char x in pcid)
                {
                    // Convert to numbers...
                    dekByteArray[counter] = ENCARRAY1.IndexOf(x);

                    // Reverse subtract PC Serial Number from current byte...
                    newINTSN = calcBytesToKey[counter] - dekByteArray[counter];
                    
                    // Subtraction wraps modulo 35: key value 3 minus serial value 10 gives -7,
                    // stored as 28.
                    if (newINTSN < 0)
                        reverseByteArray[counter] = newINTSN + 35;
                    else
                        reverseByteArray[counter] = newINTSN;

                    // Split out the decrypted key bytes...
                    if (counter <= 5)
                        snByteArray[counter] = reverseByteArray[counter];
                    else
                        dekByteArray2[max++] = reverseByteArray[counter];                  

                    ++counter;
                }


                // Determine which product option is encoded in the Decrypted Key. Do a simple array compare...
                counter = 0;
                int[] currentOptionKeys;
                bool found;
                // counter tracks the row index for the option and type decoding below.
                foreach (int[] optionKeys in this.OPTIONKEYS)
                {
                    currentOptionKeys = optionKeys;
                    found = true;
                    int localCounter = 0;
                    foreach (int currentOptionKey in currentOptionKeys)
                    {
                        // All six values must match; there is no early exit, so a mismatch only
                        // clears found.
                        if (currentOptionKey != snByteArray[localCounter++])
                            found = false;
                    }
                    // Found the key
                    if (found)
                    {
                        productLicense.licenseKey = key;
                        // Row 1 gives 1 / 2 + 1 = 1 (ProSEM) and 1 % 2 + 1 = 2 (Full).
                        productLicense.productOption = (ProductOption)((counter / 2) + 1);
                        productLicense.productType = (ProductType)((counter % 2) + 1);
                        flipper = dekByteArray2[0];
                        tmp = dekByteArray2[1];
                        // The year is the third value times 100 plus the fourth. Since each value
                        // is 0 to 34, only years whose last two digits are below 35 can be
                        // encoded.
                        tmp2 = (dekByteArray2[2] * 100) + dekByteArray2[3]; 

                        if (productLicense.productType.Equals(ProductType.Eval))
                        {                            
                            int remaining;
                            // Check if eval key has expired...
                            if ((remaining = DaysRemaining(tmp2, flipper, tmp))>= 0)
                            {
                                // Shown on each successful Eval validation, including every stored
                                // key read at startup.
                                MessageBox.Show("License key for " + productLicense.productOption.ToString() + " has " + remaining + " days remaining.");
                                // Eval key has not expired so mark as enabled...
                                productLicense.licenseEnabled = true;
                                productLicense.licenseExpired = false;
                            }
                            else
                            {
                                // Eval key has expired so mark as disabled... 
                                productLicense.licenseEnabled = false;
                                productLicense.licenseExpired = true;
                            }                                                                
                        }
                        else
                        {
                            productLicense.licenseEnabled = true;
                            productLicense.licenseExpired = false;                                                    
                        }                        
                        return productLicense;
                    }                    
                    ++counter;
               }               
               // No OPTIONKEYS row matched, so the placeholder goes back unchanged.
               return productLicense;
            }
            catch
            {
                MessageBox.Show("License key validation problem.");
                return productLicense;
            }                      
        }

        // Calcuate days remaining on an Eval key...
        private int DaysRemaining(int year, int month, int day)
        {
            DateTime keyDate;
            TimeSpan timeRemaining;

            keyDate = new DateTime(year, month, day);

            // TimeSpan.Days truncates toward zero, so partial days of elapsed time are dropped.
            timeRemaining = DateTime.Now.Subtract(keyDate);
            
            int daysRemaining;
            daysRemaining = EVALEXPIRATIONDAYS - timeRemaining.Days;
            // Example: a key date 10 days ago gives 31 - 10 = 21, and exactly 31 days gives 0,
            // still valid. A key date at least a full day in the future makes Days negative and
            // the result above 31, treated like expiry.
            if ((daysRemaining < 0) || (daysRemaining > EVALEXPIRATIONDAYS))
                return -1;
            else
                return daysRemaining;

        }

        private Licenses()
        {
        }

        public static Licenses Instance
        {
            get
            {
                // Created lazily on first access, which also loads the license file; later
                // accesses return the same object without reading the file again.
                if (instance == null)
                {
                    instance = new Licenses();
                    instance.ReadLicenseFile();
                }
                return instance;
            }
        }

    }
}
