/*
 * Plain data record holding an entry's identifier, text and description.
 */
namespace ObleVex.Models
{
    public class Item
    {
        public string Id { get; set; }
        public string Text { get; set; }
        public string Description { get; set; }
    }
}
