/*
 * Collects activity posts and renders them as a standalone HTML page of cards. WriteHTML opens the
 * target file exclusively through HtmlFileStream, which waits out sharing violations, then empties
 * it and writes an inline stylesheet and one card per post in list order. MyMitavanBriefcasePost
 * holds one post ready for display, with a helper that turns Unix seconds into a DateTime;
 * MyMitavanBriefcasePost2 is a separate plain data holder.
 */
using Mitavan.Lib.Images;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace Mitavan.Lib.Credentials
{
    public class MyMitavanBriefcase
    {

        static readonly int FILE_ACCESS_INTERVAL = 100;
        static readonly int FILE_ACCESS_NUM_TRIES = 50;
        /// <summary>
        /// HRESULT of a Windows sharing violation, matched to tell a file held open elsewhere from
        /// other IO errors.
        /// </summary>
        static readonly int SHARING_VIOLATION_HRESULT = unchecked((int)0x80070020);

        public List<MyMitavanBriefcasePost> Posts { get; set; }
        /// <summary>
        /// Counts the posts, so it follows any change to Posts.
        /// </summary>
        public int TotalNotifications { get { return Posts.Count; } }
        public DateTime UpdateTime { get; set; }
        public bool isCached { get; set; }
        public string URL { get; set; }
        public string SoftwareId { get; set; }

        public MyMitavanBriefcase()
        {
            Posts = new List<MyMitavanBriefcasePost>();
        }

        /// <summary>
        /// Opens the file for exclusive read/write, creating it if absent. A sharing violation
        /// sleeps 100 ms and retries, up to 50 attempts or about 4.9 s of waiting; any other
        /// IOException, or a violation on the last attempt, is rethrown.
        /// </summary>
        FileStream HtmlFileStream(string path)
        {
            for (int i = 0; i < FILE_ACCESS_NUM_TRIES; ++i)
            {
                FileStream fs = null;
                try
                {
                    fs = new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
                    return fs;
                }
                catch (IOException e)
                {
                    if (fs != null)
                    {
                        fs.Dispose();
                    }

                    if (Marshal.GetHRForException(e) == SHARING_VIOLATION_HRESULT && i < FILE_ACCESS_NUM_TRIES - 1)
                    {
                        Thread.Sleep(FILE_ACCESS_INTERVAL);
                        continue;
                    }

                    throw e;
                }
            }

            return null;
        }

        public bool WriteHTML(string myfile)
        {
            try
            {
                using (FileStream fs = HtmlFileStream(myfile))
                {
                    // OpenOrCreate keeps existing bytes, so the stream is rewound and truncated;
                    // without this a shorter page would leave old content at its end.
                    fs.Position = 0;
                    fs.SetLength(0);

                    // leaveOpen is true, so the writer flushes on dispose without closing the
                    // stream, which the outer using then closes.
                    using (StreamWriter sw = new StreamWriter(fs, System.Text.Encoding.UTF8, 128, true))
                    {

                        sw.Write("<!DOCTYPE html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'/></head><style>");
                        sw.Write("body { text-align: left; font-family: Sans-serif; font-size: 14px; line-height: 1.5; margin: 0px; background: #f0f0f0; }");
                        sw.Write("p { margin: 1em 0; }");
                        sw.Write(".card { margin: 10px; background: #fdfefe; border-radius: 4px; font-size: 14px;}");
                        sw.Write(".card-content-inner { padding: 16px 16px 8px 16px; position: relative; }");
                        sw.Write(".card-content-inner>p:first-child { margin-top: 0;}");
                        sw.Write(".card-content-inner>p:last-child { margin-bottom: 0;}");
                        sw.Write(".card-content-inner img { max-width: 100%; height: auto; }");
                        sw.Write(".card-footer { border-radius: 0 0 2px 2px; font-size: 12px; color: #757575; position: relative; padding: 5px 16px; box-sizing: border-box; display: -webkit-box; display: -ms-flexbox; display: -webkit-flex; display: flex; -webkit-box-pack: justify; -ms-flex-pack: justify; -webkit-justify-content: space-between; justify-content: space-between; -webkit-box-align: center; -ms-flex-align: center; -webkit-align-items: center; align-items: center; }");
                        sw.Write(".card-header { display: block; padding: 10px 10px 5px 10px; }");
                        sw.Write(".user-name { margin-left: 50px; font-size: 14px; font-weight: 600; }");
                        sw.Write(".user-companyname { margin-left: 50px; font-size: 13px; color: #757575; }");
                        sw.Write(".profilepic2 { -ms-interpolation-mode: bicubic !important; image-rendering: optimizeQuality !important; max-height: 35px; min-height: 35px; width: auto; height: auto; border-radius: 50%; border: 3px solid rgba(0,0,0,.14); box-sizing: content-box; float: left; }");
                        sw.Write("</style><body>");

                        foreach (MyMitavanBriefcasePost post in Posts)
                        {
                            // A post without a bitmap uses a fixed placeholder image address; one
                            // with a bitmap embeds it as a base64 data URI labelled JPEG, so the
                            // page needs no image files.
                            string picture = "https://login.portal.example/images/nouser.png";
                            if (post.Image != null)
                            {
                                picture = string.Format("data:image/jpg;base64,{0}", ImageUtil.ImageToBase64(post.Image));
                            }

                            // Title and GroupName are HTML-encoded, but Text is inserted as it is,
                            // so markup inside a post body is rendered. The timestamp uses the
                            // long date pattern of the current culture.
                            sw.Write("<div class='card'><div class='card-header'>" +
                                        "<img src='" + picture + "' class='profilepic2' />" +
                                        "<div class='user-name'>" + System.Net.WebUtility.HtmlEncode(post.Title) + "</div>" +
                                        "<div class='user-companyname'>" + post.Timestamp.ToString("D") + "</div>" +
                                    "</div><hr noshade style='margin: 5px 0px 0px 0px; height: 2px; border: none; color: #f0f0f0; background-color: #f0f0f0;'>" +
                                    "<div class='card-content'><div class='card-content-inner'>" + post.Text + "</div></div>" +
                                    "<hr noshade style='margin: 5px 0px 0px 0px; height: 2px; border: none; color: #f0f0f0; background-color: #f0f0f0;'>" +
                                    "<div class='card-footer'><div></div><div style='text-align: right;'>" + System.Net.WebUtility.HtmlEncode(post.GroupName) + "</div></div>" +
                                "\t</div>");

                        }
                        sw.Write("</body></html>");
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, including an IO error rethrown by HtmlFileStream, is shown in a
                // message box and reported as false.
                MessageBox.Show(ex.ToString());
                return false;
            }
            return true;
        } // WriteHTML
    } // MyMitavanBriefcase 

    public class MyMitavanBriefcasePost
    {
        public bool IsPost { get; set; }
        public string GroupName { get; set; }
        public string Title { get; set; }
        public string Text { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public int Uid { get; set; }
        public DateTime Timestamp { get; set; }
        public string PostUrl { get; set; }
        public System.Drawing.Bitmap Image { get; set; }
        public string ImagePath { get; set; }

        public MyMitavanBriefcasePost()
        {
        }

        /// <summary>
        /// Treats the value as seconds since the Unix epoch and returns the UTC clock time with
        /// Kind Unspecified; 86400 gives one day after the epoch.
        /// </summary>
        public static DateTime FromUnixTime(int unixTime)
        {
            return DateTimeOffset.FromUnixTimeSeconds(unixTime).DateTime;
        }

        /// <summary>
        /// Puts a space between the names only when both are present; a last name alone gives just
        /// that, and neither gives an empty string.
        /// </summary>
        public string Name()
        {
            System.Text.StringBuilder x = new System.Text.StringBuilder();
            if (!String.IsNullOrEmpty(FirstName))
                x.Append(FirstName);
            if (!String.IsNullOrEmpty(FirstName) && !String.IsNullOrEmpty(LastName))
                x.Append(" ");
            if (!String.IsNullOrEmpty(LastName))
                x.Append(LastName);

            return x.ToString();
        }

        /// <summary>
        /// Multi-line text dump of the post; it leaves out PostUrl and the image.
        /// </summary>
        public override string ToString()
        {
            System.Text.StringBuilder x = new System.Text.StringBuilder();
            x.AppendLine(string.Format("Post: {0}", IsPost));
            x.AppendLine("Group: " + GroupName);
            x.AppendLine(string.Format("Name: {0}, {1}", Name(), Uid));
            x.AppendLine("Title: " + Title);
            x.AppendLine("Text: " + Text);
            x.AppendLine(string.Format("Timestamp: {0}", Timestamp));
            return x.ToString();
        }

    } // MyMitavanBriefcasePost

    /// <summary>
    /// A flat record of a post with its author details and date; it has no behaviour.
    /// </summary>
    public class MyMitavanBriefcasePost2
    {

        public MyMitavanBriefcasePost2()
        {
        }
        public int Id { get; set; }
        public string Title { get; set; }
        public string Message { get; set; }
        public string Text { get; set; }
        public string Username { get; set; }
        public string CompanyName { get; set; }
        public string PostUrl { get; set; }
        public string UserPhoto { get; set; }
        public DateTime Date { get; set; }
        public string App { get; set; }
        public string Email { get; set; }
    } // MyMitavanBriefcasePost2

} // Mitavan.Lib.Credentials
