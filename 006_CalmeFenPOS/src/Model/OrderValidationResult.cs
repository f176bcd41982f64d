/*
 * Outcome of an order check: a pass flag, a message, and a code saying which rule stopped the
 * order.
 */
using System;
using CalmeFen.Interfaces;

namespace CalmeFen.POS.Model
{
    public class OrderValidationResult 
    {
        public Boolean ok { get; set; }
        public string message { get; set; }
        public OrderValidationCode code { get; set; }

        /// <summary>
        /// Generic is 0, so a newly created result carries Generic until a code is set.
        /// </summary>
        public enum OrderValidationCode {
            Generic = 0,
            DiscountAuthorizationRequired = 1,
            CtaCteNotAllowed = 2,
        }
    }
}
