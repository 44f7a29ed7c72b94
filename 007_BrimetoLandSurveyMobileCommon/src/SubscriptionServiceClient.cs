using System;
using System.Windows.Forms;
using Brimeto.LandSurveyMobile.Common;
using System.Globalization;
using Brimeto.Framework.Common;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Controls access to the Subscription local service.
    /// </summary>
    public class SubscriptionServiceClient
    {
        /// <summary>
        /// Forces the subscription service to
        /// load or reload the subscription data.
        /// This may be used after the server installs
        /// an updated subscription file over the background
        /// sync.
        /// The subscription file will also be removed if
        /// it is found to be tampered by an application.
        /// </summary>
        public static void LoadLicense()
        {
            // Every call goes to the "Subscription" local service and sets an "Action" key that
            // picks the operation.
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery( "Subscription" );
            
            query[ "Action" ] = "LoadLicense";
            // The result of RunQuery is ignored, so a failed reload is silent here; callers learn
            // of it only through a later state query.
            query.RunQuery();
        }

        /// <summary>
        /// Used to present human readable messages based on license state.
        /// </summary>
        /// <param name="state"></param>
        /// <returns></returns>
        public static string GetLicenseStateMessage( LicenseState state )
        {
            TranslationManagerBase translator = TranslationManagerBase.ApplicationTranslationManager;

            // Demo and Valid both give an empty string, meaning there is nothing to report; any
            // state not listed falls through to the generic unknown error.
            switch( state )
            {
                case LicenseState.None:
                    return translator.LicenseUnlicensed +
                        Environment.NewLine + 
                        string.Format( translator.LauncherAboutLicenseRenewInstructions, BrandingConfig.InstallationManagerName, BrandingConfig.SuiteName );
                case LicenseState.Expired:
                    return translator.LicenseExpired +
                        Environment.NewLine +
                        string.Format( translator.LauncherAboutLicenseRenewInstructions, BrandingConfig.InstallationManagerName, BrandingConfig.SuiteName );
                case LicenseState.Pending:
                    return translator.LicensePending +
                        Environment.NewLine +
                        translator.ContactBrimetoDealer;
                case LicenseState.Demo:
                case LicenseState.Valid:
                    return "";
            }            

            return translator.UnknownError;
        }

        /// <summary>
        /// Used to present human readable messages based on subscription file state.
        /// </summary>
        /// <param name="fileState"></param>
        /// <returns></returns>
        public static string GetLicenseFileStateMessage( LicenseFileState fileState )
        {
            TranslationManagerBase translator = TranslationManagerBase.ApplicationTranslationManager;
            // Ok gives an empty string. ServiceFailure suggests a reset instead of a download,
            // because the service itself failed rather than the file.
            switch (fileState)
            {
                case LicenseFileState.ServiceFailure:
                    return translator.LicenseFailurePleaseReset;
                case LicenseFileState.Missing:
                    return translator.LicenseFileMissingDownload +
                        Environment.NewLine +
                        string.Format( translator.LauncherAboutLicenseDownloadInstructions, BrandingConfig.SuiteName, BrandingConfig.InstallationManagerName );
                case LicenseFileState.InvalidSerial:
                    return translator.LicenseInvalidSerial +
                        Environment.NewLine +
                        string.Format( translator.LauncherAboutLicenseDownloadInstructions, BrandingConfig.SuiteName, BrandingConfig.InstallationManagerName );
                case LicenseFileState.Corrupt:
                    return translator.LicenseCorrupt +
                        Environment.NewLine +
                        string.Format( translator.LauncherAboutLicenseDownloadInstructions, BrandingConfig.SuiteName, BrandingConfig.InstallationManagerName );
                case LicenseFileState.Tampered:
                    return translator.LicenseTampered +
                        Environment.NewLine +
                        string.Format( translator.LauncherAboutLicenseDownloadInstructions, BrandingConfig.SuiteName, BrandingConfig.InstallationManagerName );
                case LicenseFileState.Ok:
                    return "";
            }
            // Reached only for Unknown or any value with no case, such as an int from the service
            // that matches no enum member.
            return translator.LicenseUnknown +
                Environment.NewLine +
                translator.ContactBrimetoDealer;
        }

        /// <summary>
        /// Gets the state of the license file (subscription.xml) installed on the
        /// mobile device.
        /// </summary>
        /// <returns></returns>
        public LicenseFileState GetLicenseFileState()
        {
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery( "Subscription" );

            query[ "Action" ] = "GetLicenseFileState";
                
            // ServiceFailure stays the result only when RunQuery returns false. A service error
            // message, an exception, or an unparsable state all give Unknown instead.
            LicenseFileState licenseState = LicenseFileState.ServiceFailure;

            try
            {
                if ( query.RunQuery() )
                {
                    String ErrorMsg = query[ "ErrorMsg" ];

                    if ( ErrorMsg.Length == 0 )
                    {
                        // The service returns the state as an integer, so the enum values must
                        // match its numbering. An out-of-range number is cast without error and
                        // later falls into the message method's default branch.
                        licenseState = ( LicenseFileState ) int.Parse( query[ "LicenseFileState" ] );
                    }
                    else
                    {
                        licenseState = LicenseFileState.Unknown;
                    }
                }
            }
            catch ( Exception )
            {
                licenseState = LicenseFileState.Unknown;
            }

            return licenseState;
        }

        /// <summary>
        /// Finds the license record with the highest valid status. If none are
        /// valid, finds the one with the highest invalid status.
        /// </summary>
        /// <param name="productGuid"></param>
        /// <returns></returns>
        public ProductLicenseInfo GetBestLicense( string productGuid )
        {
            ProductLicenseInfo[] allMatches = GetProductLicenseInfo( productGuid );
            if ( allMatches != null && allMatches.Length > 0 )
            {
                int indexFound = 0;
                // This relies on LicenseState ordering, where a higher value is better. The strict
                // "<" keeps the first record on ties, so with states Expired, Valid, Valid the
                // record at index 1 is chosen.
                LicenseState lastefttestState = allMatches[ 0 ].GetLicenseState();
                for (int index = 1; index < allMatches.Length; index++)
                {
                    LicenseState state = allMatches[ index ].GetLicenseState();
                    //The LicenseState enum is defined in rising order. All licenses are considered better than NONE. 
                    //None Expired - - - - - - - - - - - - - - - - - Valid >
                    //< - - - - - - - - - - - - - Worst                  Best >
                    if ( lastefttestState < state )
                    {
                        lastefttestState = state;
                        indexFound = index;
                    }
                   
                }
                return allMatches[indexFound];
            }
            return null;
        }

        /// <summary>
        /// Finds the license record with the highest valid status. If none are
        /// valid, finds the one with the highest invalid status and gets its license state.
        /// </summary>
        /// <param name="productGuid"></param>
        /// <returns></returns>
        public LicenseState GetLicenseState( string productGuid )
        {
            ProductLicenseInfo license = GetBestLicense( productGuid );

            // No records, or a failed query, counts as None, the lowest state.
            return license == null
                ?   LicenseState.None
                :   license.GetLicenseState();
        }

        /// <summary>
        /// Determines if we have a valid licence file and a valid license for the given product GUID.
        /// </summary>
        /// <param name="productGuid">The GUID of the product.</param>
        /// <param name="errorMessage">Gets localised messages that could result from a false result.</param>
        /// <returns></returns>
        public static bool IsBestLicenseValid( string productGuid, out string errorMessage )
        {
            // Both the product query and the file-state query always run, even when the first
            // result already decides the outcome.
            SubscriptionServiceClient client = new SubscriptionServiceClient();
            LicenseState overallLicenseState = client.GetLicenseState( productGuid );
            LicenseFileState overallSystemState = client.GetLicenseFileState();

            //prioritize getting a good system state first, before getting the license state
            errorMessage = "";
            // File problems are reported first, because a product state read from a bad file means
            // little. Only one message is returned even when both checks fail.
            if ( overallSystemState != LicenseFileState.Ok )
            {
                errorMessage = GetLicenseFileStateMessage( overallSystemState );
            }
            else 
                if ( overallLicenseState != LicenseState.Valid )
                {
                    errorMessage = GetLicenseStateMessage( overallLicenseState );
                }

            // Demo is not accepted here; only Valid together with an Ok file returns true.
            return overallSystemState == LicenseFileState.Ok &&
                   overallLicenseState == LicenseState.Valid;
        }

        /// <summary>
        /// Returns an Array or all matches to the custom guid license info    
        /// Returns null if no matches are found
        /// </summary>
        /// <param name="productGuid"></param>
        /// <returns></returns>
        public ProductLicenseInfo[] GetProductLicenseInfo( string productGuid )
        {
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery( "Subscription" );

            query[ "Action" ] = "GetLicenseDetailsForProduct";
            query[ "GUID" ] = productGuid;

            try
            {
                if ( query.RunQuery() )
                {
                    String ErrorMsg = query[ "ErrorMsg" ];
                    //<license><MatchesForProductGuid>
                    if ( ErrorMsg.Length == 0 )
                    {
                        // This stays null when the service lists no matches, so callers see null
                        // both for "no records" and for a failed query, never an empty array.
                        ProductLicenseInfo[] allMatches =null;
                         SimpleXmlParser matches = new SimpleXmlParser( query.ResponseInnerXml );
                         int nMatches = matches.Count( "MatchesForProductGuid.product" );
                         if (nMatches > 0)
                         {
                             allMatches = new ProductLicenseInfo[nMatches];
                             for (int i = 0; i < nMatches; i++)
                             {
                                 // The "[]" in the path together with i picks the i-th product
                                 // node from the list that Count just measured.
                                 SimpleXmlParser matchParser = matches.InnerNodes("MatchesForProductGuid.product[]", i);
                                 allMatches[i] = new ProductLicenseInfo(matchParser);
                             }
                         }
                         return allMatches;
                    }
                }
            }
            catch ( Exception )
            {
            }
            // Any exception, including a parse failure inside ProductLicenseInfo, is swallowed and
            // reported as null.
            return null;
        }

        /// <summary>
        /// Returns all products in the license.
        /// </summary>
        /// <returns></returns>
        public ProductLicenseInfo[] GetProductLicenseList()
        {
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery( "Subscription" );

            query[ "Action" ] = "GetProducts";

            try
            {
                if ( query.RunQuery() )
                {
                    String ErrorMsg = query[ "ErrorMsg" ];

                    if ( ErrorMsg.Length == 0 )
                    {
                    	ProductLicenseInfo[] result = null;
                    	// Now get all the product information
                    	SimpleXmlParser matches = new SimpleXmlParser( query.ResponseInnerXml );
                    	// This uses the same "GetProducts" reply as GetWarrantyExpirationDate, but
                    	// reads "license.product" nodes instead of the warranty tag.
                    	int nMatches = matches.Count( "license.product" );
                    	if ( nMatches > 0 )
                    	{
                    		result = new ProductLicenseInfo[ nMatches ];
                    		for ( int i = 0; i < nMatches; i++ )
                    		{
                    			SimpleXmlParser matchParser = matches.InnerNodes( "license.product[]", i );
                    			result[ i ] = new ProductLicenseInfo( matchParser );
                    		}
                    	}
                        return result;
                    }
                }
            }
            catch ( Exception )
            {
            }
            return null;
        }

        /// <summary>
        /// Returns the warranty / subscription expiration date in this license as an ISO string
        /// </summary>
        /// <returns>The warranty / subscription expiration date as per the license, null if it could not be determined</returns>
        public string GetWarrantyExpirationDate(out bool isOnSubscription)
        {
            SurveyLocalServiceQuery query = new SurveyLocalServiceQuery("Subscription");

            query["Action"] = "GetProducts";

            isOnSubscription = false;

            try
            {
                if (query.RunQuery())
                {
                    String ErrorMsg = query["ErrorMsg"];

                    if (ErrorMsg.Length == 0)
                    {
                        SimpleXmlParser matches = new SimpleXmlParser(query.ResponseInnerXml);

                        // The tag name depends on the branding config, so different brands read
                        // different warranty elements from the same reply.
                        string warrantyTag = @"license.warrantyexpiration." + BrandingConfig.LicenseFileWarrantyTag;
                        if (matches.Exists(warrantyTag + ":onsubscription"))
                        {
                            // A value that is not "true" or "false" throws, and the catch then
                            // returns null even if a date is present. isOnSubscription may already
                            // be true at that point.
                            isOnSubscription = bool.Parse(matches[warrantyTag + ":onsubscription"]);
                        }
                        if (matches.Exists(warrantyTag))
                        {
                            // The date is returned as a raw string. Parsing happens in
                            // IsEntitlementDateValid with the invariant culture.
                            return matches[warrantyTag];
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Compares the application entitlement date with that of the subscription file. Checks if the subscription is valid.
        /// </summary>
        /// <param name="appEntitlementDate">Can be DateTime.MinValue, which results in a successfull validation.</param>
        /// <param name="error">Gets localised messages that could result from a false result.</param>
        /// <returns>True if the subscription date is valid, false otherwise.</returns>
        public static bool IsEntitlementDateValid(DateTime appEntitlementDate, out string error)
        {
            error = string.Empty;
            bool categorized = true;
            // MinValue means "no entitlement date", so the check passes without asking the service
            // at all.
            if (appEntitlementDate > DateTime.MinValue)
            {
                TranslationManagerBase translator = TranslationManagerBase.ApplicationTranslationManager;
                SubscriptionServiceClient client = new SubscriptionServiceClient();

                bool onSubscription = false;

                // isOnSubscription is read but never affects the result.
                string expirationDateString = client.GetWarrantyExpirationDate(out onSubscription);

                if (!string.IsNullOrEmpty(expirationDateString))
                {
                    // Throws FormatException out of this method when the string is not a date;
                    // this is not caught here.
                    DateTime expirationDate = DateTime.Parse(expirationDateString, CultureInfo.InvariantCulture);
                    // Equal dates pass, so an expiration on the entitlement date itself is still
                    // valid.
                    categorized = (expirationDate >= appEntitlementDate);
                    if (!categorized)
                    {
                        error = translator.LicenseWarrantyExpired +
                            Environment.NewLine +
                            string.Format(translator.LauncherAboutLicenseDownloadInstructions, BrandingConfig.SuiteName, BrandingConfig.InstallationManagerName);
                    }
                }
                else
                {
                    // A missing or unreadable warranty date fails the check whenever an
                    // entitlement date is given.
                    categorized = false;
                    error = translator.LicenseWarrantyMissing
                        + Environment.NewLine
                        + string.Format(translator.LauncherAboutLicenseDownloadInstructions, BrandingConfig.SuiteName, BrandingConfig.InstallationManagerName);
                }
            }
            return categorized;
        }

        /// <summary>
        /// Describes the combined subscription file state and products' license state.
        /// States are ordered from most optimal to worst.
        /// Do not change the order!
        /// </summary>
        public enum LicenseState
        {
            /// <summary>
            /// GetBestLicense compares these values with "&lt;", so the numbers must keep rising
            /// from worst to best.
            /// </summary>
            Valid = 4,
            Demo = 3,
            Pending = 2,
            Expired = 1,
            None = 0
        }
    }
}
