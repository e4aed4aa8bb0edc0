// Stand-in for Aspose.Words (a paid, licensed library that no registry here serves). It holds only
// the members MakeUpdateCmd calls: the licence check, which refuses every licence, and loading HTML
// to save it as plain text, with the parsing handed to HtmlAgilityPack.
using System;
using System.IO;
using System.Linq;
using System.Text;
using HtmlAgilityPack;

namespace Aspose.Words
{
    public class License
    {
        /// <summary>Refuses every licence: no licence file exists for this stand-in.</summary>
        public void SetLicense(Stream stream)
        {
            throw new InvalidOperationException("The Aspose.Words licence was refused: no valid licence was given.");
        }
    }

    public enum LoadFormat
    {
        Html
    }

    public enum SaveFormat
    {
        Text
    }

    public class LoadOptions
    {
        public LoadFormat LoadFormat { get; set; }
    }

    public class Document
    {
        private readonly HtmlDocument mHtml = new();

        /// <summary>Reads the HTML document in <paramref name="stream"/> to its end.</summary>
        public Document(Stream stream, LoadOptions loadOptions)
        {
            mHtml.LoadHtml(new StreamReader(stream).ReadToEnd());
        }

        /// <summary>Writes the document's text, without markup, scripts or styles, as UTF-8.</summary>
        public void Save(Stream stream, SaveFormat saveFormat)
        {
            foreach (HtmlNode node in mHtml.DocumentNode.Descendants().Where(n => n.Name is "script" or "style" or "head").ToList())
            {
                node.Remove();
            }

            string text = HtmlEntity.DeEntitize(mHtml.DocumentNode.InnerText).Trim();
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
