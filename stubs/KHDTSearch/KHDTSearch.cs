// Stand-in for the KHDTSearch text extractor and converter, commercial wrappers over the dtSearch
// engine that are not to be had; both hand on to the dtSearch.Engine.FileConverter stand-in.
using dtSearch.Engine;

namespace KHDTSearch
{
    public class TextExtractor
    {
        public string InputFile { get; set; }
        public int ErrorCount { get; private set; }
        public string OutputString { get; private set; } = "";

        public void Execute()
        {
            using (var oConv = new FileConverter { InputFile = InputFile, OutputFormat = OutputFormats.itUTF8, OutputToString = true })
            {
                oConv.Execute();
                ErrorCount = oConv.ErrorCount;
                OutputString = oConv.OutputString;
            }
        }
    }

    public class Converter
    {
        public string InputFile { get; set; }
        // The dtSearch output format numbers: 226 is HTML.
        public int OutputFormat { get; set; } = (int)OutputFormats.itHTML;
        public bool OutputToString { get; set; }
        public int ErrorCount { get; private set; }
        public string OutputString { get; private set; } = "";

        public void Execute()
        {
            using (var oConv = new FileConverter { InputFile = InputFile, OutputFormat = (OutputFormats)OutputFormat, OutputToString = OutputToString })
            {
                oConv.Execute();
                ErrorCount = oConv.ErrorCount;
                OutputString = oConv.OutputString;
            }
        }
    }
}
