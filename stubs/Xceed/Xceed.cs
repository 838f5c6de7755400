// Stand-in for the Xceed WPF toolkit (spinner events, visual-tree search) and the Xceed Word
// library (DocX), which are not served. Only what the light editor (012) calls; the .docx is
// written by the served DocumentFormat.OpenXml.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Xceed.Wpf.Toolkit
{
    public enum SpinDirection
    {
        Increase,
        Decrease
    }

    public class SpinEventArgs : RoutedEventArgs
    {
        public SpinEventArgs(SpinDirection direction)
        {
            Direction = direction;
        }

        public SpinDirection Direction { get; private set; }
    }
}

namespace Xceed.Wpf.Toolkit.Core.Utilities
{
    public static class VisualTreeHelperEx
    {
        /// <summary>The first descendant (depth first) whose Name is elementName, or null.</summary>
        public static FrameworkElement FindDescendantByName(DependencyObject element, string elementName)
        {
            if (element == null) return null;
            var count = VisualTreeHelper.GetChildrenCount(element);
            for (int i = 0; i < count; i++)
            {
                var child = VisualTreeHelper.GetChild(element, i);
                if (child is FrameworkElement fe && fe.Name == elementName) return fe;
                var found = FindDescendantByName(child, elementName);
                if (found != null) return found;
            }
            return null;
        }
    }
}

namespace Xceed.Document.NET
{
    public enum DocumentTypes
    {
        Document,
        Template
    }

    public enum HeadingType
    {
        Heading1 = 1,
        Heading2,
        Heading3
    }

    /// <summary>A paragraph of a DocX; its formatting calls return it for chaining.</summary>
    public class Paragraph
    {
        internal readonly W.Paragraph Element;
        private readonly W.RunProperties runProperties = new W.RunProperties();

        internal Paragraph(string text)
        {
            var lines = text.Split('\n');
            var run = new W.Run(runProperties);
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0) run.AppendChild(new W.Break());
                run.AppendChild(new W.Text(lines[i]) { Space = SpaceProcessingModeValues.Preserve });
            }
            Element = new W.Paragraph(new W.ParagraphProperties(), run);
        }

        public Paragraph Bold(bool bold = true)
        {
            runProperties.Bold = bold ? new W.Bold() : null;
            return this;
        }

        /// <summary>Size in points.</summary>
        public Paragraph FontSize(double fontSize)
        {
            runProperties.FontSize = new W.FontSize { Val = ((int)Math.Round(fontSize * 2)).ToString() };
            return this;
        }

        public Paragraph Heading(HeadingType headingType)
        {
            Element.ParagraphProperties.ParagraphStyleId = new W.ParagraphStyleId { Val = headingType.ToString() };
            return this;
        }
    }
}

namespace Xceed.Words.NET
{
    using Xceed.Document.NET;

    /// <summary>A Word document built in memory and written to its path by Save.</summary>
    public class DocX : IDisposable
    {
        private readonly string path;
        private readonly List<Paragraph> paragraphs = new List<Paragraph>();

        private DocX(string path)
        {
            this.path = path;
        }

        /// <summary>A new, empty document that Save writes to filename, replacing any file there.</summary>
        public static DocX Create(string filename, DocumentTypes documentType = DocumentTypes.Document)
        {
            return new DocX(filename);
        }

        public Paragraph InsertParagraph(string text)
        {
            var paragraph = new Paragraph(text ?? "");
            paragraphs.Add(paragraph);
            return paragraph;
        }

        public void Save()
        {
            using (var document = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
            {
                var main = document.AddMainDocumentPart();
                var body = new W.Body();
                foreach (var paragraph in paragraphs)
                    body.AppendChild(paragraph.Element.CloneNode(true));
                main.Document = new W.Document(body);
                main.Document.Save();
            }
        }

        public void Dispose()
        {
        }
    }
}
