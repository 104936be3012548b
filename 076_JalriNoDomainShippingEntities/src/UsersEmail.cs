/*
 * Pairs a PO value with one email address and has no base class.
 */
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Shipping.Entities
{
    public class UsersEmail
    {
        public string PO { get; set; }
        public string Email { get; set; }
    }
}
