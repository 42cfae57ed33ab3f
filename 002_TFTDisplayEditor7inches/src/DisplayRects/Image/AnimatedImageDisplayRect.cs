/*
 * Extends an image display rect so that one flat set of per-image arrays holds three groups in a
 * row: up-lift frames, then down-lift frames, then static images. SetFramesCount rebuilds those
 * parallel arrays when a group count changes and keeps each group's existing entries, while the
 * ImageIndexOf helpers turn a group-relative index into a flat one. StartAnimation and
 * StopAnimation set a flag that Draw reads: with it off, Draw calls DrawFor43Inches, and with it
 * on, DrawNextFrame paints the frame chosen by m_CurrentFrame and m_PercentVisible. Draw never
 * advances those values itself, so MoveNextFrame has to be called between draws for the picture to
 * change.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.ComponentModel;
using LordaLia.Drawing.DisplayRects;
using TFTDisplayEditor_7_inches.DisplayRects;

namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
    public abstract class AnimatedImageDisplayRect : ImageDisplayRect2
    {
        /// <summary>
        /// Outside TFT28P, Blinking and None match no branch in DrawNextFrame, so the draw index
        /// stays 0 and the first image is shown.
        /// </summary>
        public enum AnimationTypes
        {
            None,
            Frames,
            Fluid,
            Blinking
        }

        /// <summary>
        /// In Frames mode, any value other than Up reads the down-frame group. In Fluid mode, None
        /// selects its own image.
        /// </summary>
        public enum LiftAnimationDirection
        {
            None,
            Up,
            Down
        }

        /// <summary>
        /// Each default array has two slots, indexed by the forWichOrientation argument of the
        /// DefaultImageIndexOf methods, so only 0 and 1 are valid there.
        /// </summary>
        protected int[] m_DefaultNumFramesUp = new int[2];
        protected int[] m_DefaultNumFramesDown = new int[2];
        protected int[] m_DefaultNumStaticImages = new int[2];
        protected int[] m_DefaultAnimationSpeed = new int[2];
        protected AnimationTypes[] m_DefaultAnimationType = new AnimationTypes[2];

        /// <summary>
        /// These three counts define the flat layout [up frames][down frames][static images]. They
        /// must match the length of the base arrays, so change them only through SetFramesCount or
        /// the count properties.
        /// </summary>
        protected int m_NumFramesUp;
        protected int m_NumFramesDown;
        protected int m_NumStaticImages;
        protected AnimationTypes m_AnimationType = AnimationTypes.Frames;
        /// <summary>
        /// Only stored and exposed here; the drawing and frame-stepping code never reads it.
        /// </summary>
        protected int m_AnimationSpeed = 1200;
        protected LiftAnimationDirection m_Direction = LiftAnimationDirection.Up;

        private bool m_IsAnimationOn;
        /// <summary>
        /// Runs from 0 up to the frame count (or count - 1 under TFT43P). It wraps to 0 in
        /// MoveNextFrame.
        /// </summary>
        private int m_CurrentFrame;
        /// <summary>
        /// Fraction of the frame height painted in Fluid mode. 1 means the full image, and 0 means
        /// nothing above or below the anchor edge.
        /// </summary>
        private double m_PercentVisible = 1;

        #region [Properties]

        public int[] DefaultNumFramesUp { get { return m_DefaultNumFramesUp; } }
        public int[] DefaultNumFramesDown { get { return m_DefaultNumFramesDown; } }
        public int[] DefaultNumStaticImages { get { return m_DefaultNumStaticImages; } }
        public int[] DefaultAnimationSpeed { get { return m_DefaultAnimationSpeed; } }
        public AnimationTypes[] DefaultAnimationType { get { return m_DefaultAnimationType; } }

        [Browsable(false)]
        public int NumFramesUp
        {
            get { return m_NumFramesUp; }
            set
            {
                // The rebuild runs only when the value changes, because SetFramesCount reallocates
                // every array and regenerates all descriptors.
                if (value != m_NumFramesUp)
                    SetFramesCount(value, m_NumFramesDown, m_NumStaticImages);
            }
        }

        [Browsable(false)]
        public int NumFramesDown
        {
            get { return m_NumFramesDown; }
            set
            {
                if (value != m_NumFramesDown)
                    SetFramesCount(m_NumFramesUp, value, m_NumStaticImages);
            }
        }

        [Browsable(false)]
        public int NumStaticImages
        {
            get { return m_NumStaticImages; }
            set
            {
                if (value != m_NumStaticImages)
                    SetFramesCount(m_NumFramesUp, m_NumFramesDown, value);
            }
        }

        /// <summary>
        /// The attribute ties this property to a platform setting key, and Category/Description
        /// place it in the property grid.
        /// </summary>
        [UpdatePlatformSettingValue(TFTDisplayEditor_7_inches.DisplayRects.Initialization.m_KEY_ANIM_FRAMES_TYPE), Category("Animation Settings"), Description("Type of the frames animation")]
        public AnimationTypes AnimationType
        {
            get { return m_AnimationType; }
            set { m_AnimationType = value; }
        }

        [UpdatePlatformSettingValue(TFTDisplayEditor_7_inches.DisplayRects.Initialization.m_KEY_ANIM_FRAMES_SPEED), Category("Animation Settings"), Description("Animation speed in miliseconds")]
        public int AnimationSpeed
        {
            get { return m_AnimationSpeed; }
            set { m_AnimationSpeed = value; }
        }

        [UpdatePlatformSettingValue(TFTDisplayEditor_7_inches.DisplayRects.Initialization.m_KEY_ANIM_FRAMES_DIR), Category("Animation Settings"), Description("Direction of the lift animation")]
        public LiftAnimationDirection AnimationDirection
        {
            get { return m_Direction; }
            set { m_Direction = value; }
        }

        public bool IsAnimationOn { get { return m_IsAnimationOn; } }

        #endregion

        /// <summary>
        /// Snapshot of one slot across all the parallel per-image arrays. SetFramesCount needs it
        /// because it replaces those arrays before copying entries back. The Bitmap field keeps the
        /// same object reference, not a copy of the pixels.
        /// </summary>
        protected struct FrameData
        {
            public string Path;
            public string ExportedImageName;
            public System.Drawing.Bitmap BitmapImage;
            public string TransparentColor;
            public ImageDisplayRect.BitmapFormat Format;
            public byte BmpBpp;

            public FrameData(string path, string exportedImageName, System.Drawing.Bitmap bitmapImage,
                             string transparentColor, ImageDisplayRect.BitmapFormat format, byte bmpBpp)
            {
                Path = path;
                ExportedImageName = exportedImageName;
                BitmapImage = bitmapImage;
                TransparentColor = transparentColor;
                Format = format;
                BmpBpp = bmpBpp;
            }
        }

        public int ImageIndexOfFrameUp(int frameIndex)
        { return frameIndex; }
        /// <summary>
        /// Down frames start right after the up frames. With 3 up frames, down frame 0 sits at flat
        /// index 3.
        /// </summary>
        public int ImageIndexOfFrameDown(int frameIndex)
        { return m_NumFramesUp + frameIndex; }
        /// <summary>
        /// Example: with 3 up frames and 2 down frames, static image 1 sits at 3 + 2 + 1 = 6.
        /// </summary>
        public int ImageIndexOfStaticImage(int frameIndex)
        { return m_NumFramesUp + m_NumFramesDown + frameIndex; }



        /// <summary>
        /// Returns -1 when the index is past the default count for that orientation. Negative
        /// indexes are not checked, and an orientation outside 0..1 throws
        /// IndexOutOfRangeException.
        /// </summary>
        public int DefaultImageIndexOfFrameUp(int forWichOrientation, int frameIndex)
        {
            if (frameIndex >= DefaultNumFramesUp[forWichOrientation])
                return -1;
            return frameIndex;
        }

        public int DefaultImageIndexOfFrameDown(int forWichOrientation, int frameIndex)
        {
            if (frameIndex >= DefaultNumFramesDown[forWichOrientation])
                return -1;
            return DefaultNumFramesUp[forWichOrientation] + frameIndex;
        }

        /// <summary>
        /// Same offset rule as ImageIndexOfStaticImage, but it uses the default counts of the
        /// chosen orientation. Example: defaults 2 up and 2 down give static 0 at index 4.
        /// </summary>
        public int DefaultImageIndexOfStaticImage(int forWichOrientation, int frameIndex)
        {
            if (frameIndex >= DefaultNumStaticImages[forWichOrientation])
                return -1;
            return DefaultNumFramesUp[forWichOrientation] +
                   DefaultNumFramesDown[forWichOrientation] + frameIndex;
        }

        #region [Constructor]

        public AnimatedImageDisplayRect(bool testForIntersect, bool usedAsDefault, string parentScreenName):
            base(testForIntersect, usedAsDefault, parentScreenName, true)
        {
        }

        #endregion

        #region [Methods]

        /// <summary>
        /// Called for every slot after a resize, so a descriptor always follows its flat index, not
        /// the image that was in that slot before.
        /// </summary>
        public virtual string BuildImageDescriptor(int index)
        {
            return string.Format("ID_Animation_Image{0}", index);
        }

        public void SetFramesCount(int numFramesUp, int numFramesDown, int numStaticImages)
        {
            // The old counts are captured before the fields are overwritten, because the copy-back
            // loops need the old offsets to read and the new ones to write.
            int currFramesUp = m_NumFramesUp, currFramesDown = m_NumFramesDown, currStaticImages = m_NumStaticImages, currFullCount = m_NumFramesUp + m_NumFramesDown + m_NumStaticImages;

            // Snapshot of the current entries, since the arrays below are replaced by fresh ones.
            List<FrameData> frames = new List<FrameData>(currFullCount);
            for (int i = 0; i < currFullCount; i++)
                frames.Add(new FrameData(m_Images[i], m_ExportedImagesNames[i], m_Bitmaps[i],
                                         m_TransparentColor[i], m_SrcBitmapFormats[i], m_ExportedBmpBpp[i]));

            #region [Resize Arrays]

            m_NumFramesUp = numFramesUp;
            m_NumFramesDown = numFramesDown;
            m_NumStaticImages = numStaticImages;

            int newFullCount = numFramesUp + numFramesDown + numStaticImages;
            // Last valid flat index, stored as short along with the total count.
            m_MaxIdx = (short)(newFullCount - 1);
            m_nImagesNum = (short)newFullCount;

            m_Images = new string[newFullCount];
            m_ExportedImagesNames = new string[newFullCount];
            m_Bitmaps = new System.Drawing.Bitmap[newFullCount];
            m_strImageDescriptors = new string[newFullCount];
            m_TransparentColor = new string[newFullCount];
            m_SrcBitmapFormats = new ImageDisplayRect.BitmapFormat[newFullCount];
            m_ExportedBmpBpp = new byte[newFullCount];

            // Every new slot starts empty: blank path and name, null bitmap, transparent colour
            // "[0,0,0]", format 0 and 32 bpp. Slots that are not copied back keep these values.
            for (int i = 0; i < newFullCount; i++)
            {
                m_Images[i] = "";
                m_ExportedImagesNames[i] = "";
                m_Bitmaps[i] = null;
                m_strImageDescriptors[i] = "";
                m_TransparentColor[i] = "[0,0,0]";
                m_SrcBitmapFormats[i] = 0;
                m_ExportedBmpBpp[i] = 32;
            }

            #endregion

            #region [Copy Back Data]

            // Up frames keep their indexes. When the up group shrinks, the extra old frames are
            // dropped.
            for (int i = 0; i < currFramesUp; i++)
            {
                if (i >= numFramesUp)
                    break;

                m_Images[i] = frames[i].Path;
                m_ExportedImagesNames[i] = frames[i].ExportedImageName;
                m_Bitmaps[i] = frames[i].BitmapImage;
                m_TransparentColor[i] = frames[i].TransparentColor;
                m_SrcBitmapFormats[i] = frames[i].Format;
                m_ExportedBmpBpp[i] = frames[i].BmpBpp;
            }

            // Down frames move from the old offset currFramesUp to the new offset numFramesUp and
            // are cut at the new down count. Example: old 2 up and 3 down, new 4 up and 1 down:
            // old index 2 goes to new index 4, and the loop breaks at i = 5.
            for (int i = numFramesUp, j = currFramesUp; i < numFramesUp + currFramesDown; i++, j++)
            {
                if (i >= m_NumFramesUp + numFramesDown)
                    break;

                m_Images[i] = frames[j].Path;
                m_ExportedImagesNames[i] = frames[j].ExportedImageName;
                m_Bitmaps[i] = frames[j].BitmapImage;
                m_TransparentColor[i] = frames[j].TransparentColor;
                m_SrcBitmapFormats[i] = frames[j].Format;
                m_ExportedBmpBpp[i] = frames[j].BmpBpp;
            }

            // Static images move from the old offset (up + down) to the new one in the same way
            // and are cut at the new static count.
            for (int i = numFramesUp + numFramesDown, j = currFramesUp + currFramesDown; i < numFramesUp + numFramesDown + currStaticImages; i++, j++)
            {
                if (i >= m_NumFramesUp + numFramesDown + numStaticImages)
                    break;

                m_Images[i] = frames[j].Path;
                m_ExportedImagesNames[i] = frames[j].ExportedImageName;
                m_Bitmaps[i] = frames[j].BitmapImage;
                m_TransparentColor[i] = frames[j].TransparentColor;
                m_SrcBitmapFormats[i] = frames[j].Format;
                m_ExportedBmpBpp[i] = frames[j].BmpBpp;
            }

            #endregion

            #region [New Descriptor]

            // Descriptors are rebuilt for every slot, because each one encodes its flat position
            // and the positions may have shifted.
            for (int i = 0; i < newFullCount; i++)
                m_strImageDescriptors[i] = BuildImageDescriptor(i);

            #endregion
        }

        /// <summary>
        /// Fluid playback starts empty (0% visible) at frame 0. From here on Draw goes through
        /// DrawNextFrame.
        /// </summary>
        public void StartAnimation()
        {
            m_IsAnimationOn = true;
            m_PercentVisible = 0;
            m_CurrentFrame = 0;
        }
        /// <summary>
        /// Restores full visibility, so a stopped rect shows the whole image again.
        /// </summary>
        public void StopAnimation()
        {
            m_IsAnimationOn = false;
            m_PercentVisible = 1;
            m_CurrentFrame = 0;
        }

        // seek 7 inch lift pic for non transparent byte start and end
        // generalized for up and down lift as well
        private void EstimateCurrentPercentVisibleFromImage()
        {
            // Only TFT28P picks a source image (bitmap 0 for Up, 1 for Down). Under any other
            // resolution img stays null and the method returns with m_PercentVisible unchanged.
            System.Drawing.Bitmap img = null;
            if (Properties.Settings.Default.Resolution == "TFT28P")
            {
                if (m_Direction == LiftAnimationDirection.Up)
                    img = m_Bitmaps[0];
                else if (m_Direction == LiftAnimationDirection.Down)
                    img = m_Bitmaps[1];
                else
                {
                    m_PercentVisible = 1;
                    return;
                }
            }

            // The top-left pixel is taken as the transparent colour. Pixels are compared on R, G
            // and B only, so alpha is ignored.
            System.Drawing.Color transpColor = System.Drawing.Color.Black;
            if (img != null)
                transpColor = img.GetPixel(0, 0);
            else
                return;

            if (m_Direction == LiftAnimationDirection.Up)
            {
                // Scans only the middle column. The scan starts at the row that matches the
                // current visible fraction, counted from the bottom.
                int i = (int)(img.Width * 0.5);
                int j = img.Height - (int)(m_PercentVisible * img.Height) - 1;
                // Clamps the start row to the last row. A start row past the bottom only happens
                // if m_PercentVisible is negative.
                if (j >= img.Height)
                    j = img.Height - 1;
                for (; j > -1 && img.GetPixel(i, j).R == transpColor.R && img.GetPixel(i, j).G == transpColor.G && img.GetPixel(i, j).B == transpColor.B; j--); // search up for start of NON transparency
                for (; j > -1 && (img.GetPixel(i, j).R != transpColor.R || img.GetPixel(i, j).G != transpColor.G || img.GetPixel(i, j).B != transpColor.B); j--) ; // search up for end the NON transparency
                // Example: height 100 and percent 0 give a start at row 99. If rows 60..99 match
                // the key and rows 40..59 do not, j stops at 39 and the percent becomes 0.61. If j
                // runs out to -1, the result is 1.01, which MoveNextFrame resets to 0.
                m_PercentVisible = (1.0 - (double)j / img.Height);
            }
            else if (m_Direction == LiftAnimationDirection.Down)
            {
                int i = (int)(img.Width * 0.5);
                // Down mirrors Up from the top edge. At percent 1, j equals the height, neither
                // loop runs and the value stays 1.
                int j = (int)(m_PercentVisible * img.Height);
                for (; j < img.Height && img.GetPixel(i, j).R == transpColor.R && img.GetPixel(i, j).G == transpColor.G && img.GetPixel(i, j).B == transpColor.B; j++); // search down for start of NON transparency
                for (; j < img.Height && (img.GetPixel(i, j).R != transpColor.R || img.GetPixel(i, j).G != transpColor.G || img.GetPixel(i, j).B != transpColor.B); j++); // search down for end the NON transparency
                // Example: height 100, start 0.2. If rows 20..49 match the key and rows 50..69 do
                // not, j ends at 70 and the percent becomes 0.7.
                m_PercentVisible = (double)j / img.Height;
            }
        }

        public virtual void MoveNextFrame()
        {
            // percentvisible must match the percentage of the bgdglass  and the bar in 7 inch ui
            if (Properties.Settings.Default.Resolution == "TFT28P")
            {
                // Under TFT28P the fill level comes from the next opaque band of the lift image.
                // Once it reaches 1 it wraps to empty.
                EstimateCurrentPercentVisibleFromImage();
                if (m_PercentVisible >= 1)
                    m_PercentVisible = 0;
            }
            else
            {
                // Other resolutions step by a fixed 0.1 and wrap to 0 only after passing 1.1, so
                // the last step draws a fill taller than 100%.
                m_PercentVisible += 0.1; // 4.3 inch percent visible
                if (m_PercentVisible > 1.1)
                    m_PercentVisible = 0;
            }
            m_CurrentFrame++;

            int frames = 0;
            // TFT43P caps the frame at count - 1. Other resolutions allow one more step with
            // m_CurrentFrame equal to the count. Example: 3 up frames cycle 0,1,2,3,0, and at 3
            // DrawNextFrame gets index -1 and draws a blank frame.
            if (Properties.Settings.Default.Resolution == "TFT43P")
                frames = (AnimationDirection == LiftAnimationDirection.Up) ? NumFramesUp - 1 : NumFramesDown - 1;
            else
                frames = (AnimationDirection == LiftAnimationDirection.Up) ? NumFramesUp : NumFramesDown;

            if (m_CurrentFrame > frames)
                m_CurrentFrame = 0;
        }

        public void DrawNextFrame(System.Drawing.Graphics gr, StandardRotations rotation, BackgroundImageDisplayRect visibleBackgroundRect)
        {
            int drawImageIdx = 0;
            // Blinking is drawn like Frames only under TFT28P. A frame past the count gives -1,
            // which means a blank frame.
            if (AnimationType == AnimationTypes.Frames || (Properties.Settings.Default.Resolution == "TFT28P" && AnimationType == AnimationTypes.Blinking))
            {
                if (m_Direction == LiftAnimationDirection.Up)
                    drawImageIdx = (m_CurrentFrame < m_NumFramesUp) ? ImageIndexOfFrameUp(m_CurrentFrame) : -1;
                else
                    drawImageIdx = (m_CurrentFrame < m_NumFramesDown) ? ImageIndexOfFrameDown(m_CurrentFrame) : -1;
            }
            else if (AnimationType == AnimationTypes.Fluid)
            {
                // TFT28P uses flat slots 0/1/2 directly. Other resolutions use the static group,
                // with static 0 for None, 1 for Up and 2 for Down.
                if (Properties.Settings.Default.Resolution == "TFT28P")
                {
                    if (m_Direction == LiftAnimationDirection.Up)
                        drawImageIdx = 0;
                    else if (m_Direction == LiftAnimationDirection.Down)
                        drawImageIdx = 1;
                    else
                        drawImageIdx = 2;
                }
                else
                {
                    if (m_Direction == LiftAnimationDirection.None)
                        drawImageIdx = ImageIndexOfStaticImage(0);
                    else if (m_Direction == LiftAnimationDirection.Up)
                        drawImageIdx = ImageIndexOfStaticImage(1);
                    else if (m_Direction == LiftAnimationDirection.Down)
                        drawImageIdx = ImageIndexOfStaticImage(2);
                }
            }

            Bitmap bmpFrame = null;
            // A slot with no loaded bitmap ends the draw without painting anything, not even the
            // background. Drawing always works on a copy, so the stored bitmap is never made
            // transparent, resized or rotated, and the copy can be disposed at the end.
            if (drawImageIdx > -1)
            {
                if (m_Bitmaps[drawImageIdx] == null)
                    return;
                else
                    bmpFrame = new Bitmap(m_Bitmaps[drawImageIdx]);
            }
            else
            {
                // Index -1 gives a fully transparent bitmap the size of the rect.
                bmpFrame = new Bitmap(Width, Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
                bmpFrame.SetResolution(96, 96);
                System.Drawing.Graphics tempGr = System.Drawing.Graphics.FromImage(bmpFrame);
                tempGr.Clear(Color.Transparent);
            }

            // The top-left pixel becomes the rect's BackColor. Under TFT28P with a transparent
            // background, that colour is also the key turned transparent.
            BackColor = bmpFrame.GetPixel(0, 0);
            if (TransparentBackground && Properties.Settings.Default.Resolution == "TFT28P")
                bmpFrame.MakeTransparent(BackColor);
            // A DPI of 96 / zoom makes the bitmap's physical size follow the view zoom.
            bmpFrame.SetResolution((float)(96.0 / Global.ViewZoom), (float)(96.0 / Global.ViewZoom));

            // For 90° and 270° the frame is copied, the old copy is disposed, and the new one is
            // rotated 90° so it matches the view orientation.
            if(rotation == StandardRotations._270deg ||
               rotation == StandardRotations._90deg)
            {
                Bitmap oldFrame = bmpFrame;
                bmpFrame = new Bitmap(oldFrame);
                oldFrame.Dispose();
                bmpFrame.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone);
            }

            // The zoomed image is centred in the view. Example: view width 200 and zoomed width
            // 150 give offsetX 25. An oversized image gives a negative offset.
            int imageZoomedWidth = ((int)(bmpFrame.Width * Global.ViewZoom));
            int imageZoomedHeight = ((int)(bmpFrame.Height * Global.ViewZoom));
            float offsetX = (float)(((float)(ViewWidth - imageZoomedWidth)) * 0.5);
            float offsetY = (float)(((float)(ViewHeight - imageZoomedHeight)) * 0.5);
            System.Drawing.Rectangle clipRect;
            float clippedOffX, clippedOffY;
            // Clipping only happens in non-resize mode when the zoomed image is larger than the
            // view. The negative centring offset becomes the clip offset, and the draw offset
            // drops to 0.
            if (m_ImageAutoSizeMode == ImageResizeModes.None)
            {
                if (imageZoomedWidth > ViewWidth || imageZoomedHeight > ViewHeight)
                {
                    clipRect = new System.Drawing.Rectangle(0, 0, Math.Min(ViewWidth, imageZoomedWidth), Math.Min(ViewHeight, imageZoomedHeight));
                    clippedOffX = 0; clippedOffY = 0;
                    if (imageZoomedWidth > ViewWidth)
                    {
                        clippedOffX = -offsetX;
                        offsetX = 0;
                    }

                    if (imageZoomedHeight > ViewHeight)
                    {
                        clippedOffY = -offsetY;
                        offsetY = 0;
                    }

                    // Checking drawImageIdx < 0 first keeps m_Bitmaps from being indexed with -1.
                    if (drawImageIdx < 0 || !object.ReferenceEquals(bmpFrame, m_Bitmaps[drawImageIdx]))
                        LordaLia.Drawing.DisplayRects.Utilities.Utilities.ImgClipInPlace(ref bmpFrame, ref clipRect, clippedOffX, clippedOffY, Global.ViewZoom, false);
                    else
                        bmpFrame = LordaLia.Drawing.DisplayRects.Utilities.Utilities.ImgClip(ref bmpFrame, ref clipRect, clippedOffX, clippedOffY, Global.ViewZoom, false);
                }
            }

            // Transparency and resolution are set again, because clipping can produce a bitmap
            // without them.
            if (TransparentBackground && Properties.Settings.Default.Resolution == "TFT28P")
                bmpFrame.MakeTransparent(BackColor);
            bmpFrame.SetResolution((float)(96.0 / Global.ViewZoom), (float)(96.0 / Global.ViewZoom));

            int imageFillWidth = bmpFrame.Width, imageFillHeight = bmpFrame.Height;
            // Only Fluid with a lift direction draws part of the image. Example: height 80 and
            // 0.25 visible give 20 rows.
            if (AnimationType == AnimationTypes.Fluid && AnimationDirection != LiftAnimationDirection.None)
                imageFillHeight = (int)(m_PercentVisible * bmpFrame.Height);

            RectangleF imageRect = RectangleF.Empty;
            RectangleF displayRect = RectangleF.Empty;

            // Up takes the bottom rows of the image and pins them to the bottom of the view, so
            // the fill grows upward. Down or None takes the top rows and pins them at the top.
            if (m_Direction == LiftAnimationDirection.Up)
            {
                imageRect = new RectangleF(0, bmpFrame.Height - imageFillHeight, imageFillWidth, imageFillHeight);
                displayRect = new RectangleF(ViewLeft + offsetX, ViewTop - offsetY + ViewHeight - (imageFillHeight * Global.ViewZoom), (imageFillWidth * Global.ViewZoom), (imageFillHeight * Global.ViewZoom));
            }
            else
            {
                imageRect = new RectangleF(0, 0, imageFillWidth, imageFillHeight);
                displayRect = new RectangleF(ViewLeft + offsetX, ViewTop + offsetY, (imageFillWidth * Global.ViewZoom), (imageFillHeight * Global.ViewZoom));
            }

            // The background under the rect is painted first so the previous frame is erased. With
            // rulers on, the painted area grows by RulerSize on every side.
            Bitmap bgImage = Global.AppMainWindow.SelectedScreen.BaseImage;
            if (bgImage != null)
            {
                if (LordaLia.Drawing.DisplayRects.Initialization.EnableMillimiteredRulers)
                    gr.DrawImage(bgImage, new System.Drawing.Rectangle(ViewLeft - Global.RulerSize, ViewTop - Global.RulerSize, ViewWidth + 2 * Global.RulerSize, ViewHeight + 2 * Global.RulerSize), new System.Drawing.Rectangle(ViewLeft, ViewTop, ViewWidth + 2 * Global.RulerSize, ViewHeight + 2 * Global.RulerSize), GraphicsUnit.Pixel);
                else
                    gr.DrawImage(bgImage, ViewRect, ViewRect, GraphicsUnit.Pixel);
            }
            else
            {
                System.Drawing.Color backColor = System.Drawing.Color.Black;
                // A plain-colour background is filled with its colour, forced to full alpha. Any
                // other background rect uses its BackColor.
                if(visibleBackgroundRect is BackgroundDisplayRect)
                {
                    BackgroundDisplayRect clrRct = (BackgroundDisplayRect)visibleBackgroundRect;
                    backColor = System.Drawing.Color.FromArgb(255, clrRct.Color.R, clrRct.Color.G, clrRct.Color.B);
                }
                else
                {
                    BackgroundImageDisplayRect clrRct = visibleBackgroundRect;
                    backColor = System.Drawing.Color.FromArgb(255, clrRct.BackColor.R, clrRct.BackColor.G, clrRct.BackColor.B);
                }
                gr.FillRectangle(new System.Drawing.SolidBrush(backColor), ViewRect);
            }
            base.DrawMillimeteredRulers(gr, true);

            // Any resize mode stretches the whole bitmap over the view and ignores the
            // partial-fill rectangles, so the fluid fill only shows in non-resize mode.
            if (m_ImageAutoSizeMode == ImageResizeModes.None)
                gr.DrawImage(bmpFrame, displayRect, imageRect, GraphicsUnit.Pixel);
            else
                gr.DrawImage(bmpFrame, ViewLeft, ViewTop, ViewWidth, ViewHeight);

            // Only the working copy is disposed; the bitmap stored in m_Bitmaps is untouched.
            bmpFrame.Dispose();
        }

        public void Draw(System.Drawing.Graphics gr, StandardRotations rotation, BackgroundImageDisplayRect visibleBackgroundRect)
        {
            // The flag is true only under TFT28P and is passed to DrawFor43Inches when the
            // animation is off.
            bool restoreBckClrOnDispose = false;
            if (Properties.Settings.Default.Resolution == "TFT28P")
                restoreBckClrOnDispose = true;

            if (!m_IsAnimationOn)
                DrawFor43Inches(ref gr, rotation, restoreBckClrOnDispose);
            else
                DrawNextFrame(gr, rotation, visibleBackgroundRect);
        }

        #endregion
    }
}
