/*
 * Reads a ticket number from multi-line driver output whose second-to-last line is numeric.
 */
using DriversPOSCommon;
using System;
using CalmeFen.Libs;

namespace CalmeFen.POS.Repository
{
    public class DriverOutputHasar2GNumberHandler : DriverOutputHandler
    {
        public DriverOutputHasar2GNumberHandler(DriverOutputHandler next, IProgress progress) : base(next, progress)
        {
        }

        protected override DriverResponse DoHandle(string output)
        {
            // After "\r" is removed and doubled newlines are collapsed, "OK\r\n123\r\n" splits
            // into ["OK", "123", ""]. The trailing empty element puts the number at index Length -
            // 2.
            var arr = output.Replace("\r", "").Replace("\n\n", "\n").Split('\n');
            if (arr.Length >= 2 && StringUtils.IsNumeric(arr[arr.Length - 2]))
            {
                DriverResponse jObj = new DriverResponse();
                Progress.InformProgress("Ticket impreso", 100);
                jObj.Ok = true;
                jObj.Number = int.Parse(arr[arr.Length - 2]);
                return jObj;
            }

            return null;
        }
    }
}
