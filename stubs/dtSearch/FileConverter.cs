// Stand-in for dtSearch's file converter (dtSearch.Engine.FileConverter), a commercial engine that
// is not to be had. It reads plain text, HTML and RTF (RTF through the RtfPipe package) and writes
// HTML, RTF or plain text; any other input counts an error and gives no output.
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace dtSearch.Engine
{
    public enum OutputFormats
    {
        itUTF8 = 238,
        itHTML = 226,
        itRTF = 227
    }

    public class FileConverter : IDisposable
    {
        public string InputFile { get; set; }
        public string InputText { get; set; }
        public OutputFormats OutputFormat { get; set; } = OutputFormats.itHTML;
        public bool OutputToString { get; set; }
        public string OutputString { get; private set; } = "";
        public int ErrorCount { get; private set; }

        public void Execute()
        {
            OutputString = "";
            ErrorCount = 0;
            string sInput = InputText;
            string sKind = "text";
            if (string.IsNullOrEmpty(sInput))
            {
                if (string.IsNullOrEmpty(InputFile) || !File.Exists(InputFile)) { ErrorCount = 1; return; }
                sInput = File.ReadAllText(InputFile);
                string sExt = Path.GetExtension(InputFile).ToLowerInvariant();
                // This stub recognises only RTF, HTML and plain-text inputs, and any other file
                // gives ErrorCount 1 with an empty OutputString; dtSearch's own FileConverter also
                // reads formats such as word-processor documents, spreadsheets and PDF files.
                if (sExt == ".rtf" || sInput.StartsWith("{\\rtf")) sKind = "rtf";
                else if (sExt == ".htm" || sExt == ".html" || sInput.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0) sKind = "html";
                else if (!new[] { ".txt", ".text", ".csv", ".log" }.Contains(sExt) || sInput.Contains('\0')) { ErrorCount = 1; return; }
            }

            string sHtml;
            try
            {
                sHtml = sKind == "rtf" ? RtfPipe.Rtf.ToHtml(sInput) : sKind == "html" ? sInput : "<p>" + HttpUtility.HtmlEncode(sInput).Replace("\r\n", "\n").Replace("\n", "<br>\n") + "</p>";
            }
            catch (Exception)
            {
                ErrorCount = 1;
                return;
            }

            string sText = sKind == "text" ? sInput : HttpUtility.HtmlDecode(Regex.Replace(Regex.Replace(sHtml, "<(br|/p|/div|/tr)[^>]*>", "\n", RegexOptions.IgnoreCase), "<[^>]*>", "")).Trim();
            if (OutputFormat == OutputFormats.itHTML)
                OutputString = sHtml.IndexOf("<body", StringComparison.OrdinalIgnoreCase) >= 0 ? sHtml : "<html>\n<head><meta charset=\"utf-8\"></head>\n<body>\n" + sHtml + "\n</body>\n</html>";
            else if (OutputFormat == OutputFormats.itRTF)
                OutputString = sKind == "rtf" ? sInput : ToRtf(sText);
            else
                OutputString = sText;
        }

        private static string ToRtf(string sText)
        {
            var oRtf = new StringBuilder("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Arial;}}\\f0\\fs20 ");
            foreach (char c in sText.Replace("\r\n", "\n"))
            {
                if (c == '\\' || c == '{' || c == '}') oRtf.Append('\\').Append(c);
                else if (c == '\n') oRtf.Append("\\par\n");
                else if (c > 127) oRtf.Append("\\u").Append((int)c).Append('?');
                else oRtf.Append(c);
            }
            return oRtf.Append('}').ToString();
        }

        public void Dispose() { }
    }
}
