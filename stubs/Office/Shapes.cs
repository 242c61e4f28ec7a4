// Stands in for Word's InlineShapes and InlineShape (Microsoft.Office.Interop.Word): no Office
// runs here. A picture is Chr(1) in a story that keeps the file's path, its size in points and
// whether its aspect ratio is locked.
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public class InlineShapes : Items<InlineShape>
    {
        private readonly Range scope;

        internal InlineShapes(Range scope, Func<IEnumerable<InlineShape>> items) : base(items)
        {
            this.scope = scope;
        }

        // The picture replaces the range (or goes in at it); the range then covers the picture.
        public InlineShape AddPicture(string FileName, object LinkToFile = null, object SaveWithDocument = null, object Range = null)
        {
            Range target = Range as Range ?? scope;
            PictureData p = new PictureData { Path = FileName };
            float[] size = ReadSize(FileName);
            p.Width = size != null ? size[0] : 12f;
            p.Height = size != null ? size[1] : p.Width;
            p.NoAspect = size == null;
            Props fmt = target.Story.FmtAt(target.StartPos);
            target.Replace(new List<Glyph> { new Glyph(Story.PictureChar, p, fmt) });
            return new InlineShape(target.Story, p);
        }

        // Size in points from the file: an EMF header's frame, else the image's pixels and dpi.
        private static float[] ReadSize(string path)
        {
            try
            {
                byte[] head = new byte[40];
                using (FileStream fs = File.OpenRead(path))
                {
                    if (fs.Read(head, 0, 40) == 40 && BitConverter.ToInt32(head, 0) == 1)
                    {
                        int w = BitConverter.ToInt32(head, 32) - BitConverter.ToInt32(head, 24);
                        int h = BitConverter.ToInt32(head, 36) - BitConverter.ToInt32(head, 28);
                        if (w > 0 && h > 0) return new[] { w * 72f / 2540f, h * 72f / 2540f };
                    }
                }
                using (System.Drawing.Image img = System.Drawing.Image.FromFile(path))
                {
                    float dx = img.HorizontalResolution > 0 ? img.HorizontalResolution : 96f;
                    float dy = img.VerticalResolution > 0 ? img.VerticalResolution : 96f;
                    if (img.Width > 0 && img.Height > 0) return new[] { img.Width * 72f / dx, img.Height * 72f / dy };
                }
            }
            catch (Exception)
            {
            }
            return null;
        }
    }

    public class InlineShape
    {
        private readonly Story story;
        private readonly PictureData p;

        internal InlineShape(Story story, PictureData p)
        {
            this.story = story;
            this.p = p;
        }

        public MsoTriState LockAspectRatio
        {
            get => p.LockAspectRatio;
            set => p.LockAspectRatio = value;
        }

        // With the aspect ratio locked, setting one side scales the other (unless the file gave
        // no size, so there is no aspect to keep).
        public float Width
        {
            get => p.Width;
            set
            {
                if (p.LockAspectRatio == MsoTriState.msoTrue && !p.NoAspect && p.Width > 0) p.Height = p.Height * value / p.Width;
                p.Width = value;
            }
        }

        public float Height
        {
            get => p.Height;
            set
            {
                if (p.LockAspectRatio == MsoTriState.msoTrue && !p.NoAspect && p.Height > 0) p.Width = p.Width * value / p.Height;
                p.Height = value;
            }
        }

        public Range Range
        {
            get
            {
                int i = story.Cells.FindIndex(g => g.Tag == p);
                if (i < 0) throw Story.Error("The object has been deleted.");
                return new Range(story, i, i + 1);
            }
        }
    }
}
