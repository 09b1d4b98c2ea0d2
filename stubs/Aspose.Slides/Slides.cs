// Stand-in for Aspose.Slides, a paid library that cannot be had here. It holds only what the
// gallery's PowerPoint import (DrataVia.ValdaRex.BaseModules.UI's GalleryEdit.aspx.vb) calls: License.SetLicense, Presentation /
// Pptx.PresentationEx opened from a stream, their Slides and Slide(Ex).GetThumbnail.
// Nothing here can read or render a PowerPoint file, so opening a presentation throws a
// NotSupportedException that says so; the upload then fails with that message instead of adding
// nothing without a word. No licence of the library can be had either: SetLicense refuses the one it
// is given, as the library does for a licence it can't read.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace Aspose.Slides
{
    public class License
    {
        public void SetLicense(string licenseName)
        {
            throw new InvalidOperationException("The Aspose.Slides licence '" + licenseName + "' can't be set: the library is replaced here by a stand-in, and no licence of it can be had.");
        }
    }

    internal static class Renderer
    {
        internal static NotSupportedException NotAvailable()
        {
            return new NotSupportedException("PowerPoint files cannot be read here: Aspose.Slides is replaced by a stand-in that renders no slides.");
        }
    }

    /// <summary>
    /// A .ppt/.pps presentation.
    /// </summary>
    public class Presentation
    {
        public Presentation(Stream stream)
        {
            throw Renderer.NotAvailable();
        }

        public IList<Slide> Slides
        {
            get { throw Renderer.NotAvailable(); }
        }
    }

    public class Slide
    {
        public Image GetThumbnail(double scaleX, double scaleY)
        {
            throw Renderer.NotAvailable();
        }
    }
}

namespace Aspose.Slides.Pptx
{
    /// <summary>
    /// A .pptx/.ppsx presentation.
    /// </summary>
    public class PresentationEx
    {
        public PresentationEx(Stream stream)
        {
            throw Renderer.NotAvailable();
        }

        public IList<SlideEx> Slides
        {
            get { throw Renderer.NotAvailable(); }
        }
    }

    public class SlideEx
    {
        public Image GetThumbnail(double scaleX, double scaleY)
        {
            throw Renderer.NotAvailable();
        }
    }
}
