/*
 * Maps one activity entry of an XML payload onto a plain object through XmlSerializer, with each
 * property bound to the snake_case element named in its attribute.
 */
using System.Xml.Serialization;

namespace Mitavan.Lib.Credentials
{
    public class LatestActivity
    {
        [XmlElement("title")]
        public string Title { get; set; }

        [XmlElement("text")]
        public string Text { get; set; }

        [XmlElement("comment")]
        public string Comment { get; set; }

        [XmlElement("comment_lastname")]
        public string CommentLastName { get; set; }

        [XmlElement("lastname")]
        public string LastName { get; set; }

        [XmlElement("nid")]
        public int Nid { get; set; }

        /// <summary>
        /// The flag elements is_edited and is_post are read as integers, not booleans, so the XML
        /// must carry numeric text for them.
        /// </summary>
        [XmlElement("is_edited")]
        public int IsEdited { get; set; }

        [XmlElement("comment_uid")]
        public string CommentUid { get; set; }

        [XmlElement("comment_firstname")]
        public string CommentFirstName { get; set; }

        [XmlElement("uid")]
        public int Uid { get; set; }

        [XmlElement("post_url")]
        public string PostUrl { get; set; }

        [XmlElement("groupname")]
        public string GroupName { get; set; }

        [XmlElement("is_post")]
        public int IsPost { get; set; }

        [XmlElement("gid")]
        public int Gid { get; set; }

        [XmlElement("firstname")]
        public string FirstName { get; set; }

        /// <summary>
        /// The timestamp is kept as a raw integer and is not turned into a date here.
        /// </summary>
        [XmlElement("timestamp")]
        public int Timestamp { get; set; }
    }
}
