/*
 * Links one FAQ row to one tag row by their ids, with navigation properties to both.
 */
namespace Mitavan.Lib.Credentials.Legacy
{
    public class Help_FAQsTags
    {
        public int Id { get; set; }
        public int FAQ_Id { get; set; }
        public int Tag_Id { get; set; }
    
        public virtual Help_FAQs Help_FAQs { get; set; }
        public virtual Help_Tags Help_Tags { get; set; }
    }
}
