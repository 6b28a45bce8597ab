/*
 * Plain Button subclass that adds no behaviour of its own.
 */
using Xamarin.Forms;
 
namespace ObleVex.Code
{
   public class AdvCustomButton:Button
    {
        public AdvCustomButton()
        {

        }
    }
}
