/*
 * Checks the stored license key against this device's serial number and moves the workflow to
 * "FullLicense", "EvalStillGood", "EvalExpired" or "NoLicense". The key comes from the shared user
 * settings, which TempUserSettings reads and writes directly. The serial number, the key and the
 * validated flag are collected in TempLicenseData.
 */
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;
using Obraria.Licensing;
using Brimeto.LandSurveyMobile.Common;

namespace SiteFID_Monitor
{
    public class CheckLicense : HeadlessJob
    {
        ProductLicense pl;
        UserSettings m_TempUserSettings;
        LicenseData m_TempLicenseData;
        /// <summary>
        /// Has no backing field of its own: it reads and writes UserSettingsService.Settings, so
        /// assigning it replaces the settings for the whole program.
        /// </summary>
        public UserSettings TempUserSettings
        {
            get { return UserSettingsService.Settings; }
            set { UserSettingsService.Settings = value; }
        }
        public LicenseData TempLicenseData
        {
            get { return m_TempLicenseData; }
            set { m_TempLicenseData = value; }
        }
        public override void Start()
        {
            if (this.TempLicenseData == null)
            {
                this.TempLicenseData = new LicenseData();
            }

            if (this.TempUserSettings == null)
            {
                this.TempUserSettings = new UserSettings();
            }

            // A null key becomes an empty string before validation, so ValidateLicenseKey always
            // receives a string.
            if (this.TempUserSettings.LicenseKey == null)
            {
                this.TempUserSettings.LicenseKey = "";
            }

            Obraria.Licensing.Licenses providerEngine = Obraria.Licensing.Licenses.Instance;
            this.TempLicenseData.PCID = providerEngine.GetSerialNumber();
            this.TempLicenseData.LicenseKey = this.TempUserSettings.LicenseKey;
            pl = providerEngine.ValidateLicenseKey(this.TempLicenseData.LicenseKey, this.TempLicenseData.PCID);
            
            // The product option is tested first, so a key for any other option ends as
            // "NoLicense" even when it is enabled or expired.
            if (pl.productOption != ProductOption.ProSEM)
            {
                this.SetState("NoLicense");
                return;
            }
            
            // The settings are saved only on this enabled path.
            if (pl.licenseEnabled)
            {
                this.TempLicenseData.LicenseValidated = true;

                if (pl.productType == ProductType.Full)
                {
                    this.SetState("FullLicense");
                }
                if (pl.productType == ProductType.Eval)
                {
                    this.SetState("EvalStillGood");
                }
                UserSettingsService.Save();

                return;
            }

            // The expired flag is consulted only when the license is not enabled.
            if (pl.licenseExpired)
            {
                this.SetState("EvalExpired");
                return;
            }

            this.SetState("NoLicense");
            return;

        }
    }
}
