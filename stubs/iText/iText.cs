// STAND-IN for iText 7 (not served by the package registry here): the namespaces, types and members
// that 001's shooting-order PDF (principale.OrdineTiro.vb) calls, and no others. The work is handed on to
// PDFsharp-MigraDoc: pages, tables with spans, paragraphs, fonts, the logo image and page breaks;
// Document.Close writes the file that the PdfWriter names.
using System;
using System.Collections.Generic;
using System.IO;
using MigraDoc.DocumentObjectModel;
using MigraDoc.Rendering;
using PdfSharp.Fonts;
using MDTable = MigraDoc.DocumentObjectModel.Tables.Table;

namespace iText.Kernel.Geom
{
    public class PageSize
    {
        public static readonly PageSize A4 = new PageSize(595, 842);
        public float Width { get; }
        public float Height { get; }

        public PageSize(float width, float height) { Width = width; Height = height; }

        public PageSize Rotate() { return new PageSize(Height, Width); }
    }
}

namespace iText.Kernel.Pdf
{
    public class PdfWriter
    {
        internal readonly string Filename;

        public PdfWriter(string filename) { Filename = filename; }
    }

    public class PdfDocument
    {
        internal readonly PdfWriter Writer;
        internal Geom.PageSize PageSize = Geom.PageSize.A4;

        public PdfDocument(PdfWriter writer) { Writer = writer; }

        public void SetDefaultPageSize(Geom.PageSize pageSize) { PageSize = pageSize; }
    }

    public class PdfNumber
    {
        /// <summary>
        /// The value is dropped in this stub, unlike iText, where a PdfNumber keeps it as a PDF
        /// number object.
        /// </summary>
        public PdfNumber(double value) { }
    }
}

namespace iText.Kernel.Font
{
    public class PdfFont
    {
        internal readonly string Family;

        internal PdfFont(string family) { Family = family; }
    }

    /// <summary>A TrueType file becomes a font family for the renderer; the family is the file's name.</summary>
    public static class PdfFontFactory
    {
        internal static readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
        internal static string Last;

        /// <summary>
        /// Unlike iText, which parses the font program into a font object, this stub only reads the
        /// file's bytes, registers them for PDFsharp's resolver under the file name as the family,
        /// and records that family as the last one made, which Close then makes the document's
        /// default font.
        /// </summary>
        public static PdfFont CreateFont(string fontProgram)
        {
            string family = Path.GetFileNameWithoutExtension(fontProgram);
            lock (Files) Files[family] = File.ReadAllBytes(fontProgram);
            if (!(GlobalFontSettings.FontResolver is Resolver)) GlobalFontSettings.FontResolver = new Resolver();
            Last = family;
            return new PdfFont(family);
        }

        sealed class Resolver : IFontResolver
        {
            public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
            {
                // A family that no CreateFont call registered falls back to the last registered
                // one, and bold or italic are ignored, so every face PDFsharp asks for gets one of
                // the loaded files; iText has no such fallback.
                lock (Files) return new FontResolverInfo(Files.ContainsKey(familyName) ? familyName : Last);
            }

            public byte[] GetFont(string faceName)
            {
                lock (Files) return Files[faceName];
            }
        }
    }
}

namespace iText.Kernel.Colors
{
    public class Color
    {
        internal readonly byte R, G, B;

        internal Color(byte r, byte g, byte b) { R = r; G = g; B = b; }

        internal MigraDoc.DocumentObjectModel.Color ToMigraDoc() { return new MigraDoc.DocumentObjectModel.Color(R, G, B); }
    }

    public static class ColorConstants
    {
        public static readonly Color BLUE = new Color(0, 0, 255);
        public static readonly Color WHITE = new Color(255, 255, 255);
    }
}

namespace iText.IO.Image
{
    public class ImageData
    {
        internal readonly string Filename;

        internal ImageData(string filename) { Filename = filename; }
    }

    public static class ImageDataFactory
    {
        public static ImageData Create(string filename)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException("Image not found", filename);
            return new ImageData(filename);
        }
    }
}

namespace iText.Layout.Properties
{
    public enum AreaBreakType { NEXT_AREA, NEXT_PAGE, LAST_PAGE }

    public enum HorizontalAlignment { LEFT, CENTER, RIGHT }
}

namespace iText.Layout.Borders
{
    public class Border
    {
        /// <summary>Set on a cell side, it hides that side.</summary>
        public static readonly Border NO_BORDER = null;
    }
}

namespace iText.Layout.Element
{
    using iText.Kernel.Colors;
    using iText.Kernel.Font;
    using iText.Layout.Borders;
    using iText.Layout.Properties;

    public class Paragraph
    {
        internal readonly string Text;
        internal PdfFont Font;
        internal float? FontSize, Leading;

        public Paragraph(string text) { Text = text; }

        public Paragraph SetFont(PdfFont font) { Font = font; return this; }
        public Paragraph SetFontSize(float fontSize) { FontSize = fontSize; return this; }
        public Paragraph SetFixedLeading(float leading) { Leading = leading; return this; }

        internal void Render(MigraDoc.DocumentObjectModel.Paragraph p)
        {
            p.AddText(Text);
            if (Font != null) p.Format.Font.Name = Font.Family;
            if (FontSize.HasValue) p.Format.Font.Size = FontSize.Value;
            if (Leading.HasValue) { p.Format.LineSpacingRule = LineSpacingRule.Exactly; p.Format.LineSpacing = Unit.FromPoint(Leading.Value); }
        }
    }

    public class Image
    {
        internal readonly IO.Image.ImageData Data;
        internal float? Width;

        public Image(IO.Image.ImageData data) { Data = data; }

        public Image SetWidth(float width) { Width = width; return this; }
    }

    public class Cell
    {
        internal readonly int Rowspan, Colspan;
        internal readonly List<object> Content = new List<object>();
        internal bool NoBorder, NoLeft, NoRight;
        internal Color Background, FontColor;

        public Cell() : this(1, 1) { }

        public Cell(int rowspan, int colspan) { Rowspan = rowspan; Colspan = colspan; }

        public Cell Add(Paragraph element) { Content.Add(element); return this; }
        public Cell Add(Image element) { Content.Add(element); return this; }
        public Cell SetBorder(Border border) { NoBorder = border == null; return this; }
        public Cell SetBorderLeft(Border border) { NoLeft = border == null; return this; }
        public Cell SetBorderRight(Border border) { NoRight = border == null; return this; }
        public Cell SetBackgroundColor(Color color) { Background = color; return this; }
        public Cell SetFontColor(Color color) { FontColor = color; return this; }
    }

    /// <summary>Cells fill the rows left to right, a new row when one is full, as iText lays them out.</summary>
    public class Table
    {
        readonly int columns;
        readonly List<Cell> cells = new List<Cell>();
        HorizontalAlignment? alignment;
        PdfFont font;
        float? fontSize;

        public Table(int numColumns) { columns = numColumns; }

        /// <summary>
        /// Ignored in this stub: every table spans the full width between the margins, split into
        /// equal columns, whether or not this is called, while in iText a table without it is sized
        /// to its content.
        /// </summary>
        public Table UseAllAvailableWidth() { return this; }
        public Table AddCell(Cell cell) { cells.Add(cell); return this; }
        public Table SetHorizontalAlignment(HorizontalAlignment? horizontalAlignment) { alignment = horizontalAlignment; return this; }
        public Table SetFont(PdfFont font) { this.font = font; return this; }
        public Table SetFontSize(float fontSize) { this.fontSize = fontSize; return this; }

        internal void Render(Section section, Unit width)
        {
            MDTable t = section.AddTable();
            t.Borders.Width = 0.5;
            if (font != null) t.Format.Font.Name = font.Family;
            if (fontSize.HasValue) t.Format.Font.Size = fontSize.Value;
            if (alignment == HorizontalAlignment.CENTER) t.Rows.Alignment = MigraDoc.DocumentObjectModel.Tables.RowAlignment.Center;
            if (alignment == HorizontalAlignment.RIGHT) t.Rows.Alignment = MigraDoc.DocumentObjectModel.Tables.RowAlignment.Right;
            for (int c = 0; c < columns; c++) t.AddColumn(Unit.FromPoint(width.Point / columns));

            var taken = new HashSet<long>();
            int row = 0, col = 0;
            foreach (Cell cell in cells)
            {
                while (col >= columns || taken.Contains(row * 1000L + col))
                {
                    if (++col >= columns) { row++; col = 0; }
                }
                while (t.Rows.Count <= row + cell.Rowspan - 1) t.AddRow();
                var target = t.Rows[row].Cells[col];
                int span = Math.Min(cell.Colspan, columns - col);
                if (span > 1) target.MergeRight = span - 1;
                if (cell.Rowspan > 1) target.MergeDown = cell.Rowspan - 1;
                for (int r = 0; r < cell.Rowspan; r++)
                    for (int c = 0; c < span; c++) taken.Add((row + r) * 1000L + col + c);
                if (cell.NoBorder) target.Borders.Visible = false;
                if (cell.NoLeft) target.Borders.Left.Visible = false;
                if (cell.NoRight) target.Borders.Right.Visible = false;
                if (cell.Background != null) target.Shading.Color = cell.Background.ToMigraDoc();
                if (cell.FontColor != null) target.Format.Font.Color = cell.FontColor.ToMigraDoc();
                foreach (object content in cell.Content)
                {
                    var paragraph = content as Paragraph;
                    if (paragraph != null) { paragraph.Render(target.AddParagraph()); continue; }
                    var image = (Image)content;
                    var picture = target.AddImage(image.Data.Filename);
                    if (image.Width.HasValue) picture.Width = Unit.FromPoint(image.Width.Value);
                }
                col += span;
            }
        }
    }

    public class AreaBreak
    {
        /// <summary>
        /// The type is ignored here and each break adds a page break, even LAST_PAGE, which in
        /// iText moves to the last page instead.
        /// </summary>
        public AreaBreak(AreaBreakType areaBreakType) { }
    }
}

namespace iText.Layout
{
    using iText.Kernel.Pdf;
    using iText.Layout.Element;

    public class Document
    {
        readonly PdfDocument pdf;
        readonly MigraDoc.DocumentObjectModel.Document document = new MigraDoc.DocumentObjectModel.Document();
        readonly Section section;
        float top = 36, right = 36, bottom = 36, left = 36;

        public Document(PdfDocument pdfDoc)
        {
            pdf = pdfDoc;
            section = document.AddSection();
        }

        public void SetMargins(float topMargin, float rightMargin, float bottomMargin, float leftMargin)
        {
            top = topMargin; right = rightMargin; bottom = bottomMargin; left = leftMargin;
        }

        public Document Add(Table table)
        {
            table.Render(section, Unit.FromPoint(pdf.PageSize.Width - left - right));
            return this;
        }

        public Document Add(AreaBreak areaBreak)
        {
            section.AddPageBreak();
            return this;
        }

        public void Close()
        {
            PageSetup setup = section.PageSetup;
            setup.PageWidth = Unit.FromPoint(pdf.PageSize.Width);
            setup.PageHeight = Unit.FromPoint(pdf.PageSize.Height);
            setup.TopMargin = Unit.FromPoint(top);
            setup.RightMargin = Unit.FromPoint(right);
            setup.BottomMargin = Unit.FromPoint(bottom);
            setup.LeftMargin = Unit.FromPoint(left);
            // Unlike iText, whose default font is Helvetica, the whole document's Normal style
            // takes the family of the most recent CreateFont call.
            if (Kernel.Font.PdfFontFactory.Last != null) document.Styles[StyleNames.Normal].Font.Name = Kernel.Font.PdfFontFactory.Last;
            var renderer = new PdfDocumentRenderer { Document = document };
            renderer.RenderDocument();
            renderer.PdfDocument.Save(pdf.Writer.Filename);
        }
    }
}
