/*
 * Plain BoxView subclass that adds no behaviour of its own.
 */
using Xamarin.Forms;
using Xamarin.Forms.Internals;
using Xamarin.Forms.Xaml;
namespace ObleVex.Forms.Models
{
    public class MyBoxView:BoxView
    {
        public MyBoxView()
        { 
        
        }
    }
    
}
