namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// The certificate problem codes a certificate policy is handed.
    /// </summary>
    public enum CertificateProblem
    {
        CertNOERROR = 0,
        CertCN_NO_MATCH = unchecked((int)0x800B010F)
    }
}
