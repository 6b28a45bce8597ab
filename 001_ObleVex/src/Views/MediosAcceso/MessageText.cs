/*
 * Holds one mutable text value; the empty constructor leaves it null until set.
 */
using Xamarin.Forms;

namespace ObleVex.Views.MediosAcceso
{
    public class MessageText
    {
        public string Text { get; set; }
        public MessageText()
        {
        }
    }
}
