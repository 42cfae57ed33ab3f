/*
 * Models the splash screen image rectangle with the fixed section [RGB565.SplashScreenImage] and
 * the descriptor ID_SplashScreen_Image. It leaves saving and loading to the base class and adds
 * only WriteConfig, which writes Used, the rectangle and the image path.
 */
namespace TFTDisplayEditor_7_inches.DisplayRects.Image
{
using System;
    public class SplashScreenImage : BackgroundImageDisplayRect
    {
        /// <summary>
        /// Used, the rectangle and the image are exported, the index range is not, and the default
        /// image path is "/sys/".
        /// </summary>
        public SplashScreenImage(LordaLia.Drawing.DisplayRects.DisplayItem itemName, IDX associatedRowIndex, bool testForIntersect, bool usedAsDefault) : base(testForIntersect, usedAsDefault)
        {
            m_ItemName = itemName;
            m_AssociatedRowIndex = (int)associatedRowIndex;
            m_strFileSection = "[RGB565.SplashScreenImage]";
            m_strMinIdxDescriptor = "";
            m_strMaxIdxDescriptor = "";
            m_strImageDescriptorPrefix = "";
            m_strImageDescriptors[0] = "ID_SplashScreen_Image";
            m_strDefaultRelImagePath = "/sys/";
            m_bExportUsed = true;
            m_bExportDisplayRect = true;
            m_bExportIdxs = false;
            m_bExportImages = true;
        }

        //WriteConfig
        public void WriteConfig(ref System.IO.TextWriter f, string strRelativePath)
        {

            //write the file section
            f.WriteLine("[RGB565.SplashScreenImage]");

            f.WriteLine(string.Format("Used={0}", Used));
            f.WriteLine(string.Format("DisplayRect.Left={0}", m_DisplayRect.Left));
            f.WriteLine(string.Format("DisplayRect.Top={0}", m_DisplayRect.Top));
            // Right and Bottom are written one less than stored, so a stored Right of 800 becomes
            // 799.
            f.WriteLine(string.Format("DisplayRect.Right={0}", m_DisplayRect.Right - 1));
            f.WriteLine(string.Format("DisplayRect.Bottom={0}", m_DisplayRect.Bottom - 1));
            string strImageName = "";

            // TFT43P takes the name from get_ImageName with a bmp extension; other resolutions use
            // the first exported image name.
            if (Properties.Settings.Default.Resolution == "TFT43P")
            {
                strImageName = get_ImageName(0, "bmp");
            }
            else
            {
                strImageName = m_ExportedImagesNames[0];
            }

            if (strImageName != "")
            {
                // Slashes in both parts become backslashes, and an empty name writes a question
                // mark instead.
                f.WriteLine(string.Format("ID_SplashScreen_Image={0}{1}", strRelativePath.Replace('/', '\\'), strImageName.Replace('/', '\\')));
            }
            else
            {
                f.WriteLine("ID_SplashScreen_Image=?");
            }
            f.WriteLine();
        }
    }
}
