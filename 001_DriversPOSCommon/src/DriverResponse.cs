/*
 * Result of a driver call: a number, a success flag and error details.
 */
namespace DriversPOSCommon
{
    public class DriverResponse
    {
        public int Number { get; set; }

        public bool Ok { get; set; }

        public string ErrorMessage { get; set; }

        public string ErrorCode { get; set; }
    }
}
