/*
 * Holds a success flag, a display value, an internal value and an error message.
 */
namespace ObleVex.Code
{
    class WSPruebaResult
    {
        public bool Correcto { get; set; }
        public string Value_ToShow { get; set; }
        public string Value_Intern { get; set; }
        public string ErrorMessage { get; set; }
    }
}
