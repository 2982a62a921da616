/*
 * Stores one image per StyleGlyph value and produces recolored copies of it. A glyph is rasterized
 * once into a pixel array whose alpha comes from the image drawn over white. Each requested
 * foreground color then fills the array's color bits to make a new bitmap. Recolored bitmaps are
 * cached per glyph, color and mirroring in _coloredCache; replacing any glyph image empties the
 * whole cache and disposes its bitmaps. Images marked as owned in Update are disposed by this set
 * when replaced or cleared.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Collections;
using C1.Win.C1InputPanel.Localization;

#endregion

namespace C1.Win.C1InputPanel
{
    #region StyleGlyphSet

    /// <summary>
    /// Contains a set of SymbolStyle objects that correspond to glyphs.
    /// </summary>
    public class StyleGlyphSet
    {
        #region Static

        /// <summary>
        /// static constructor
        /// </summary>
        static StyleGlyphSet()
        {
            // Array lengths come from the enum's name count, so a StyleGlyph member cast to int
            // must lie in 0..n-1.
            _names = Enum.GetNames(typeof(StyleGlyph));
            _length = _names.Length;
        }

        /// <summary>
        /// Parses a string and returns an index in style image array.
        /// Returns true if string contains a valid image type name; otherwise returns false.
        /// </summary>
        private static bool _StyleGlyphFromName(string name, out int index)
        {
            if (!string.IsNullOrEmpty(name))
            {
                for (int i = 1; i < _length; i++)
                {
                    if (name.Equals(_names[i], StringComparison.OrdinalIgnoreCase))
                    {
                        index = i;
                        return true;
                    }
                }
            }

            index = 0;
            return false;
        }

        private static string[] _names;
        private static int _length;

        #endregion

        #region Construction

        /// <summary>
        /// Parallel per-glyph arrays: the source image, whether the set owns it, the rasterized
        /// pixel map, whether that map was mirrored, and the map's size.
        /// </summary>
        internal StyleGlyphSet(InputStyle inputStyle)
        {
            _inputStyle = inputStyle;
            _images = new Image[_length];
            _imgOwns = new BitArray(_length, false);
            _coloredMaps = new int[_length][];
            _coloredMapsFlip = new BitArray(_length, false);
            _coloredMapsSize = new Size[_length];
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Returns a glyph image.
        /// </summary>
        public Image this[StyleGlyph styleGlyph]
        {
            get
            {
                return _images[(int)styleGlyph];
            }
        }

        /// <summary>
        /// Replaces the image of a glyph specifing how an original source image should be disposed.
        /// </summary>
        public void Update(StyleGlyph styleGlyph, Image img, bool owns)
        {
            // Slot 0 is ignored, and ownership is never recorded for a null image. The ownership
            // flag is updated even when the same image is passed again. Only a different image
            // clears the colored cache and the slot's map, disposes the old image if it was owned,
            // and notifies the InputStyle.
            int index = (int)styleGlyph;
            if (index > 0)
            {
                var oldImage = _images[index];
                var oldOwns = _imgOwns[index];

                _imgOwns[index] = owns && img != null;

                if (!object.ReferenceEquals(oldImage, img))
                {
                    _images[index] = img;

                    if (_coloredCache.Count > 0)
                    {
                        _ClearColoredCache();
                    }

                    _coloredMaps[index] = null;

                    if (oldOwns)
                    {
                        oldImage.Dispose();
                    }

                    _inputStyle.NotifyStyleChanged();
                }

            }
        }

        /// <summary>
        /// Returns a glyph as a modified bitmap where semi-transparent image is filled with a solid color.
        /// </summary>
        public Image GetColored(StyleGlyph styleGlyph, Color foreColor, bool flipRtl)
        {
            int index = (int)styleGlyph;

            // The cache key packs the glyph index into the top byte and the color's RGB into the
            // lower three, e.g. index 3 with pure red gives 0x03FF0000. Alpha is dropped, so
            // colors differing only in alpha share one bitmap, and a mirrored request uses the
            // negated key.
            int argb = foreColor.ToArgb() & 0xffffff; // zero alpha part

            int colorHash = (index << 24) | argb;

            if (flipRtl)
            {
                colorHash = -colorHash;
            }

            Image coloredImg;
            if (!_coloredCache.TryGetValue(colorHash, out coloredImg))
            {
                // A slot without an image returns null, and nothing is added to the cache.
                coloredImg = _images[index];

                if (coloredImg != null)
                {
                    var map = _coloredMaps[index];

                    // The map is rebuilt when it is missing or was made for the other mirroring,
                    // so alternating flipRtl values re-rasterize every time; the size is recorded
                    // from the image at that moment.
                    if (map == null || _coloredMapsFlip[index] != flipRtl)
                    {
                        int width = coloredImg.Width;
                        int height = coloredImg.Height;

                        _coloredMapsSize[index] = new Size(width, height);

                        map = _RasterizeImage(coloredImg, width, height, flipRtl);
                        _coloredMaps[index] = map;
                        _coloredMapsFlip[index] = flipRtl;
                    }

                    // The map itself is recolored in place and a new bitmap is built from it. The
                    // returned image stays in the cache and is disposed whenever that cache is
                    // cleared.
                    coloredImg = _SetImageColor(map, argb, _coloredMapsSize[index]);
                    _coloredCache.Add(colorHash, coloredImg);
                }
            }

            return coloredImg;
        }

        /// <summary>
        /// Returns a glyph image size.
        /// </summary>
        public Size GetSize(StyleGlyph styleGlyph)
        {
            int index = (int)styleGlyph;

            // Prefers the size recorded at rasterization; otherwise it uses the image's own size,
            // or Size.Empty when the slot has no image.
            if (_coloredMaps[index] != null)
            {
                return _coloredMapsSize[index];
            }


            var img = _images[index];

            if (img != null)
            {
                return new Size(img.Width, img.Height);
            }

            return Size.Empty;
        }

        #endregion

        #region Internal stuff

        internal void Clear()
        {
            // Empties the colored cache, clears every slot from 1 up, disposes owned images and
            // then marks nothing owned; no notification is sent.
            if (_coloredCache.Count > 0)
            {
                _ClearColoredCache();
            }

            for (int index = 1; index < _length; index++)
            {
                _coloredMaps[index] = null;

                var oldImage = _images[index];
                _images[index] = null;

                if (_imgOwns[index])
                {
                    oldImage.Dispose();
                }
            }

            _imgOwns.SetAll(false);
        }

        #endregion

        #region Private stuff

        private InputStyle _inputStyle;
        private Image[] _images;
        private BitArray _imgOwns;
        private int[][] _coloredMaps;
        private BitArray _coloredMapsFlip;
        private Size[] _coloredMapsSize;

        private Dictionary<int, Image> _coloredCache = new Dictionary<int, Image>();

        private void _ClearColoredCache()
        {
            foreach (var kvp in _coloredCache)
            {
                if (kvp.Value != null)
                {
                    kvp.Value.Dispose();
                }
            }

            _coloredCache.Clear();
        }

        // convert image to array of pixels with black RGB color and alpha channel proportinal to luminosity
        private static int[] _RasterizeImage(Image img, int width, int height, bool flip)
        {
            // Draws the image scaled to width by height over an opaque white background, mirrors
            // it horizontally if asked, and copies the pixels out. A 32bpp bitmap has rows of
            // exactly width*4 bytes, so one flat copy of width*height ints covers it.
            int pcount = width * height;
            int[] result = new int[pcount];

            using (var bmp = new Bitmap(width, height, PixelFormat.Format32bppArgb))
            {
                using (var graphics = Graphics.FromImage(bmp))
                {
                    graphics.Clear(Color.White);
                    graphics.DrawImage(img, 0, 0, width, height);
                }

                if (flip)
                {
                    bmp.RotateFlip(RotateFlipType.RotateNoneFlipX);
                }

                var bitmapData = bmp.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
                Marshal.Copy(bitmapData.Scan0, result, 0, pcount);
                bmp.UnlockBits(bitmapData);
            }

            // ~p << 8 shifts each inverted red byte into alpha, so alpha = 255 minus red: white
            // gives 0, black 255, and gray 128 gives 127. The lower three bytes are overwritten
            // later by _SetImageColor.
            for (int i = 0; i < pcount; i++)
            {
                // non linear luma/alpha gamma, black RGB channels
                result[i] = ~result[i] << 8;
            }

            return result;
        }

        // paint converted pixels with solid color
        private static Image _SetImageColor(int[] pixels, int argb, Size size)
        {
            int pcount = size.Width * size.Height;
            for (int i = 0; i < pcount; i++)
            {
                // Keeps each pixel's alpha and replaces the RGB bits with argb, whose alpha byte
                // is already zero. Because only RGB changes, the same map can be recolored again
                // for another color.
                pixels[i] = (pixels[i] & unchecked((int)0xff000000)) | argb;
            }

            // The new bitmap is not in a using block because the caller stores and returns it; it
            // has the map's recorded size, so pcount ints fill it exactly.
            var bmp = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
            var bitmapData = bmp.LockBits(new Rectangle(0, 0, size.Width, size.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            Marshal.Copy(pixels, 0, bitmapData.Scan0, pcount);
            bmp.UnlockBits(bitmapData);

            return bmp;
        }

        #endregion
    }

    #endregion
}
