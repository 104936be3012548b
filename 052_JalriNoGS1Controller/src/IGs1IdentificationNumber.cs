/*
 * A GS1 number with its application identifier, text forms and check digit.
 */
namespace JalriNo.GS1.Controller
{
    public interface IGs1IdentificationNumber
    {
        string ApplicationIdentifier { get; }
        string Number { get; }
        string FullNumber { get; }
        int CheckDigit(); 
    }

}
