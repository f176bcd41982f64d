/*
 * Parameterless exception that adds no fields or message to Exception.
 */
using System;

namespace DriversPOSCommon
{
    public class CierreZRequeridoException: Exception
    {
        public CierreZRequeridoException()
        {
        }
    }
}
