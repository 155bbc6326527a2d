// Stands in for Office (PowerPoint): the shapes on a slide, master or layout, and the class behind it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("809D25F5-C6AB-4139-91A7-FC8AD5CA41CA")]
    public interface Shapes : IEnumerable
    {
        int Count { get; }

        /// <summary>A shape by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        Shape this[object Index] { get; }

        /// <summary>As the indexer, for callers that name the member.</summary>
        Shape Item(object Index);

        /// <summary>The shapes that are placeholders of the slide's layout.</summary>
        Shapes Placeholders { get; }

        Shape AddTextbox(MsoTextOrientation Orientation, float Left, float Top, float Width, float Height);
        Shape AddTitle();
        Shape AddShape(MsoAutoShapeType Type, float Left, float Top, float Width, float Height);
        Shape AddTable(int NumRows, int NumColumns, float Left = -1, float Top = -1, float Width = -1, float Height = -1);

        /// <summary>The shapes named or numbered by Index (one or an array), or all of them.</summary>
        ShapeRange Range([Optional] object Index);

        /// <summary>Adds copies of the shapes on the application's clipboard or, when a picture was copied (in
        /// Excel) after them, that picture, of its size, in the middle of the slide.</summary>
        ShapeRange Paste();

        /// <summary>As Paste; a picture format (PNG) pastes one picture of the shapes' bounds.</summary>
        ShapeRange PasteSpecial(PpPasteDataType DataType = PpPasteDataType.ppPasteDefault, MsoTriState DisplayAsIcon = MsoTriState.msoFalse,
            string IconFileName = "", int IconIndex = 0, string IconLabel = "", MsoTriState Link = MsoTriState.msoFalse);

        /// <summary>A line, or a connector, from the begin point to the end point; its box spans both.</summary>
        Shape AddLine(float BeginX, float BeginY, float EndX, float EndY);
        Shape AddConnector(MsoConnectorType Type, float BeginX, float BeginY, float EndX, float EndY);

        /// <summary>A picture of the image file; the stand-in keeps its size (the image's, where -1), not its pixels.</summary>
        Shape AddPicture(string FileName, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width = -1, float Height = -1);

        /// <summary>An object embedded from the file, of the class named (else the file type's); the stand-in
        /// draws none, so where no size is given it takes a default one.</summary>
        Shape AddOLEObject(float Left = 0, float Top = 0, float Width = -1, float Height = -1, string ClassName = "", string FileName = "");
    }

    public class ShapesClass : Shapes
    {
        internal readonly SlideClass Slide;
        internal readonly List<ShapeClass> List = new List<ShapeClass>();
        private readonly Func<MsoThemeColorIndex, int?> _theme;
        private int _lastId = 1;

        internal ShapesClass(SlideClass slide) : this(slide, c => slide.Slides.Presentation.Theme(c))
        {
            Slide = slide;
        }

        /// <summary>The shapes of a slide, master or layout, whose theme colours theme resolves.</summary>
        internal ShapesClass(object owner, Func<MsoThemeColorIndex, int?> theme)
        {
            Owner = owner;
            _theme = theme;
        }

        /// <summary>The slide, master or layout the shapes are on.</summary>
        internal object Owner { get; }

        public int Count => List.Count;

        public Shape Item(object Index) => this[Index];

        /// <summary>The stand-in's shapes are made by the code, never from a layout: none is a placeholder.</summary>
        public Shapes Placeholders
        {
            get
            {
                var placeholders = new ShapesClass(Owner, _theme);
                placeholders.List.AddRange(List.Where(s => s.Type == MsoShapeType.msoPlaceholder));
                return placeholders;
            }
        }

        [IndexerName("_Default")]
        public Shape this[object Index]
        {
            get
            {
                ShapeClass found = Index is string name
                    ? List.Find(s => s.Name == name)
                    : Index is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return found ?? throw new COMException("No shape " + Index + ".");
            }
        }

        public Shape AddTextbox(MsoTextOrientation Orientation, float Left, float Top, float Width, float Height)
        {
            var shape = Add(MsoShapeType.msoTextBox, MsoAutoShapeType.msoShapeRectangle, "TextBox", Left, Top, Width, Height, null);
            shape.TextFrame2.Orientation = Orientation;
            return shape;
        }

        /// <summary>The slide's title placeholder, across the top of a 960 by 540 slide.</summary>
        public Shape AddTitle()
        {
            var shape = (ShapeClass)Add(MsoShapeType.msoPlaceholder, MsoAutoShapeType.msoShapeRectangle, "Title", 48, 30, 864, 90, null);
            shape.Placeholder = new PlaceholderFormatClass(PpPlaceholderType.ppPlaceholderTitle) { Name = shape.Name };
            return shape;
        }

        public Shape AddShape(MsoAutoShapeType Type, float Left, float Top, float Width, float Height)
        {
            return Add(MsoShapeType.msoAutoShape, Type, Type.ToString().Replace("msoShape", ""), Left, Top, Width, Height, null);
        }

        /// <summary>A table; left out, its place and size are PowerPoint's defaults for a 960 by 540 slide.</summary>
        public Shape AddTable(int NumRows, int NumColumns, float Left = -1, float Top = -1, float Width = -1, float Height = -1)
        {
            if (NumRows < 1 || NumColumns < 1)
                throw new COMException("A table has at least one row and one column.");
            float width = Width < 0 ? 800 : Width, height = Height < 0 ? 40 * NumRows : Height;
            var table = new TableClass(NumRows, NumColumns, width, height, _theme);
            return Add(MsoShapeType.msoTable, MsoAutoShapeType.msoShapeNotPrimitive, "Table", Left < 0 ? 80 : Left, Top < 0 ? 120 : Top, width, height, table);
        }

        public ShapeRange Range([Optional] object Index)
        {
            if (Index == null || Index == System.Type.Missing)
                return new ShapeRangeClass(List.ToArray());
            var indexes = Index is System.Array array ? array.Cast<object>() : new[] { Index };
            return new ShapeRangeClass(indexes.Select(i => (ShapeClass)this[i]).ToArray());
        }

        public ShapeRange Paste()
        {
            var setup = (Slide ?? throw new COMException("Shapes are pasted on a slide.")).Slides.Presentation.PageSetup;
            if (PictureClipboard.Pasted(Slide.Slides.Presentation.App.ClipboardCopiedAt) is System.Drawing.SizeF picture)
                return new ShapeRangeClass(new[] { (ShapeClass)Add(MsoShapeType.msoPicture, MsoAutoShapeType.msoShapeNotPrimitive, "Picture",
                    (setup.SlideWidth - picture.Width) / 2, (setup.SlideHeight - picture.Height) / 2, picture.Width, picture.Height, null) });
            var clipboard = Slide.Slides.Presentation.App.Clipboard;
            if (clipboard == null || clipboard.Length == 0)
                throw new COMException("The clipboard is empty.");
            return new ShapeRangeClass(clipboard.Select(AddCopy).ToArray());
        }

        public ShapeRange PasteSpecial(PpPasteDataType DataType = PpPasteDataType.ppPasteDefault, MsoTriState DisplayAsIcon = MsoTriState.msoFalse,
            string IconFileName = "", int IconIndex = 0, string IconLabel = "", MsoTriState Link = MsoTriState.msoFalse)
        {
            if (DataType != PpPasteDataType.ppPastePNG || PictureClipboard.Pasted(Slide?.Slides.Presentation.App.ClipboardCopiedAt ?? 0) != null)
                return Paste();
            var clipboard = (Slide ?? throw new COMException("Shapes are pasted on a slide.")).Slides.Presentation.App.Clipboard;
            if (clipboard == null || clipboard.Length == 0)
                throw new COMException("The clipboard is empty.");
            float left = clipboard.Min(s => s.Left), top = clipboard.Min(s => s.Top);
            var picture = Add(MsoShapeType.msoPicture, MsoAutoShapeType.msoShapeNotPrimitive, "Picture", left, top,
                              clipboard.Max(s => s.Left + s.Width) - left, clipboard.Max(s => s.Top + s.Height) - top, null);
            return new ShapeRangeClass(new[] { (ShapeClass)picture });
        }

        /// <summary>One group of the shapes, drawn where the topmost of them was; the group is selected.</summary>
        internal ShapeClass Group(ShapeClass[] members)
        {
            if (members.Length < 2 || members.Any(m => !List.Contains(m)))
                throw new COMException("Only two or more shapes of one slide can be grouped.");
            float left = members.Min(s => s.Left), top = members.Min(s => s.Top);
            int position = members.Max(m => List.IndexOf(m));
            var group = (ShapeClass)Add(MsoShapeType.msoGroup, MsoAutoShapeType.msoShapeNotPrimitive, "Group", left, top,
                                        members.Max(s => s.Left + s.Width) - left, members.Max(s => s.Top + s.Height) - top, null);
            List.Remove(group);
            List.Insert(position + 1, group);
            group.Members = members.OrderBy(m => List.IndexOf(m)).ToList();
            foreach (var member in group.Members)
            {
                List.Remove(member);
                Slide?.Slides.Presentation.Window.SelectionObject.Forget(member);
                member.Group = group;
            }
            if (Slide != null)
                group.Select();
            return group;
        }

        /// <summary>The group's shapes back on the slide, in its place; the group is gone.</summary>
        internal ShapeRange Ungroup(ShapeClass group)
        {
            int position = List.IndexOf(group);
            if (position < 0)
                throw new COMException("Only a group on a slide can be ungrouped.");
            List.RemoveAt(position);
            Slide?.Slides.Presentation.Window.SelectionObject.Forget(group);
            List.InsertRange(position, group.Members);
            group.Members.ForEach(m => m.Group = null);
            return new ShapeRangeClass(group.Members.ToArray());
        }

        public Shape AddLine(float BeginX, float BeginY, float EndX, float EndY)
        {
            return Add(MsoShapeType.msoLine, MsoAutoShapeType.msoShapeNotPrimitive, "Straight Connector", Math.Min(BeginX, EndX), Math.Min(BeginY, EndY),
                       Math.Abs(EndX - BeginX), Math.Abs(EndY - BeginY), null);
        }

        public Shape AddConnector(MsoConnectorType Type, float BeginX, float BeginY, float EndX, float EndY)
        {
            var shape = (ShapeClass)AddLine(BeginX, BeginY, EndX, EndY);
            shape.Connector = MsoTriState.msoTrue;
            return shape;
        }

        public Shape AddPicture(string FileName, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width = -1, float Height = -1)
        {
            if (!System.IO.File.Exists(FileName))
                throw new COMException("The picture file " + FileName + " can't be found.");
            float width = Width, height = Height;
            if (width < 0 || height < 0)
            {
                using (var image = System.Drawing.Image.FromFile(FileName))
                {
                    width = width < 0 ? image.Width * 72f / 96 : width;
                    height = height < 0 ? image.Height * 72f / 96 : height;
                }
            }
            return Add(MsoShapeType.msoPicture, MsoAutoShapeType.msoShapeNotPrimitive, "Picture", Left, Top, width, height, null);
        }

        public Shape AddOLEObject(float Left = 0, float Top = 0, float Width = -1, float Height = -1, string ClassName = "", string FileName = "")
        {
            var format = new OLEFormatClass(ClassName, FileName);
            var shape = (ShapeClass)Add(MsoShapeType.msoEmbeddedOLEObject, MsoAutoShapeType.msoShapeNotPrimitive, "Object", Left, Top, Width < 0 ? 288 : Width, Height < 0 ? 144 : Height, null);
            shape.OLEObject = format;
            return shape;
        }

        /// <summary>A copy of a shape: its box, text, table text and tags.</summary>
        internal ShapeClass AddCopy(ShapeClass source)
        {
            TableClass table = null;
            if (source.TableObject != null)
            {
                table = new TableClass(source.TableObject.RowCount, source.TableObject.ColumnCount, source.Width, source.Height, _theme);
                for (int row = 1; row <= table.RowCount; row++)
                    for (int column = 1; column <= table.ColumnCount; column++)
                        table.Cell(row, column).Shape.TextFrame.TextRange.Text = source.TableObject.Cell(row, column).Shape.TextFrame.TextRange.Text;
            }
            var copy = (ShapeClass)Add(source.Type, source.AutoShapeType, "Copy", source.Left, source.Top, source.Width, source.Height, table);
            copy.Name = source.Name;
            if (source.HasTextFrame == MsoTriState.msoTrue)
                copy.TextFrame.TextRange.Text = source.TextFrame.TextRange.Text;
            for (int i = 1; i <= source.Tags.Count; i++)
                copy.Tags.Add(source.Tags.Name(i), source.Tags.Value(i));
            return copy;
        }

        private Shape Add(MsoShapeType type, MsoAutoShapeType autoShapeType, string kind, float left, float top, float width, float height, TableClass table)
        {
            int id = ++_lastId;
            var shape = new ShapeClass(this, id, kind + " " + (id - 1), type, autoShapeType, table, _theme) { Left = left, Top = top, Width = width, Height = height };
            List.Add(shape);
            return shape;
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
