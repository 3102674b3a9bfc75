using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Drawing;

namespace RalveLin.Forms
{
	/// <summary>
	/// Bitmaps are loaded once per name and kept for the life of the process; every caller gets the
	/// same shared Bitmap instance.
	/// </summary>
	public class BitmapTable
	{
		// Cache lookup by name
		private static Dictionary<string, Bitmap> bitmapCache;

		// The static constructor for the class Bitmaptable 
		static BitmapTable()
		{
			bitmapCache = new Dictionary<string,Bitmap>();
		}

		// Gets a bitmap from the specified name, caching it after the first load.
		public static System.Drawing.Bitmap GetBitmap(string Name)
		{
			Bitmap bitmap;

			// Check if the bitmap is cached
			if (!bitmapCache.TryGetValue(Name, out bitmap))
			{
				// Open a stream
				Assembly assembly = Assembly.GetExecutingAssembly();
				// The resource name is the fixed "RalveLin.Forms.Bitmaps." prefix plus Name, so
				// Name must include the file extension as embedded.
				Stream stream = assembly.GetManifestResourceStream("RalveLin.Forms.Bitmaps." + Name);

				// Create the bitmap
				bitmap = new System.Drawing.Bitmap(stream);
				if(bitmap != null)
				{
					// Add to cache
					bitmapCache.Add(Name, bitmap);
				}
			}

			// A cached bitmap is returned as is, so a caller that disposes it breaks every later
			// lookup of that name.
			return bitmap;
		}

		// Create a image list from a bitmap
		// Supports caching
		public static ImageList GetImageList(string Name, int Width, int Height)
		{
			Bitmap bitmap;

            // Try cached bitmap first
            if (!bitmapCache.TryGetValue(Name, out bitmap))
            {
                // Open a stream
                Assembly assembly = Assembly.GetExecutingAssembly();
                Stream stream = assembly.GetManifestResourceStream("RalveLin.Forms.Bitmaps." + Name);

                // Create the bitmap
                bitmap = new System.Drawing.Bitmap(stream);
                // The indexer is used here, so a repeated store under one name overwrites instead
                // of throwing as Add would.
                bitmapCache[Name] = bitmap;
            }
			
			if(bitmap != null)
			{
				// Set the bitmap and size
				ImageList iList = new ImageList();
				iList.ImageSize = new Size(Width, Height);
				// AddStrip cuts the bitmap into Width-wide images, so a 160x16 strip with Width 16
				// gives ten images.
				iList.Images.AddStrip(bitmap);

				return iList;
			}

			return null;		// something failed
		}
	}
}
