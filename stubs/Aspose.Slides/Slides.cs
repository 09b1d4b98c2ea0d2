// Stand-in for Aspose.Slides, a paid library that cannot be had here. It holds only what the
// gallery's PowerPoint import (062 GalleryEdit.aspx.vb) calls: License.SetLicense, Presentation /
// Pptx.PresentationEx opened from a stream, their Slides and Slide(Ex).GetThumbnail.
// Nothing here can read or render a PowerPoint file, so opening a presentation throws a
// NotSupportedException that says so; the upload then fails with that message instead of adding
// nothing without a word. SetLicense accepts the name or stream it is given and does nothing: the
// stand-in has no licensed features to unlock, and no licence is made or checked here.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace Aspose.Slides
{
    public class License
    {
        // Nothing to unlock in the stand-in: the licence given is accepted and not read.
        public void SetLicense(string licenseName)
        {
        }

        public void SetLicense(Stream licenseStream)
        {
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
            get { return new List<Slide>(); }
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
            get { return new List<SlideEx>(); }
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
