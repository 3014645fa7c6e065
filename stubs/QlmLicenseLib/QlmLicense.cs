// Stand-in for Soraco QLM's QlmLicenseLib.QlmLicense, the client of a licence server. It always refuses: no key
// validates, activation fails, the server never answers, and no member can be set to change that.
namespace QlmLicenseLib
{
    public class QlmLicense
    {
        public bool IsValid => false;
        public int FeatureSet => 0;
        public int FeatureSet1 => 0;
        public bool IsEvaluation => false;
        public bool EvaluationExpired => true;
        public int EvaluationRemainingDays => 0;

        /// <summary>Checks a key for a computer; the answer is the refusal message.</summary>
        public string ValidateLicenseEx(string licenseKey, string computerID) =>
            "The license key is not valid: the license server refused it.";

        public bool ActivateLicense(string webServiceUrl, string licenseKey, string computerID, ref string computerKey, ref string response)
        {
            computerKey = "";
            response = "Activation failed: the license server refused the request.";
            return false;
        }

        public bool PingServer(string webServiceUrl, ref string response)
        {
            response = "The license server did not answer.";
            return false;
        }
    }
}
