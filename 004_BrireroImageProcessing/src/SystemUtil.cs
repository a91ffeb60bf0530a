using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing.Imaging;
using System.IO;
using System.Net;

namespace Brirero
{
	/// <summary>
	/// Timing of operations, image file types and http transfers that carry a session id.
	/// </summary>
	public class SystemUtil
	{
		static readonly Dictionary<string, Stopwatch> timers = new Dictionary<string, Stopwatch>();

		/// <summary>
		/// Starts (start true) or stops the timer of label; a stop writes the elapsed time to the
		/// debug output. A start without a stop is simply restarted the next time.
		/// </summary>
		public static void Timing(bool start, string label)
		{
			Stopwatch watch;
			if (start)
				timers[label] = Stopwatch.StartNew();
			else if (timers.TryGetValue(label, out watch))
			{
				timers.Remove(label);
				Debug.WriteLine(label + ": " + watch.ElapsedMilliseconds + " ms");
			}
		}

		/// <summary>The image format that belongs to the extension of path (PNG when unknown).</summary>
		public static ImageFormat GetImageFileType(string path)
		{
			switch (Path.GetExtension(path).ToLowerInvariant())
			{
				case ".jpg":
				case ".jpeg":
					return ImageFormat.Jpeg;
				case ".bmp":
					return ImageFormat.Bmp;
				case ".tif":
				case ".tiff":
					return ImageFormat.Tiff;
				default:
					return ImageFormat.Png;
			}
		}

		/// <summary>
		/// The body of a GET of uri, sent with the session id when one is given. The body is
		/// handed back in memory, so that the response is closed (a Bitmap keeps its stream).
		/// </summary>
		public static Stream GetHTTPDownloadStream(Uri uri, string sessionID)
		{
			MemoryStream body = new MemoryStream();
			using (WebResponse response = CreateRequest(uri, sessionID, "GET").GetResponse())
				response.GetResponseStream().CopyTo(body);
			body.Position = 0;
			return body;
		}

		/// <summary>A PUT request for uri, ready for GetRequestStream and GetResponse.</summary>
		public static HttpWebRequest GetHTTPUploadRequest(Uri uri, string sessionID)
		{
			return CreateRequest(uri, sessionID, "PUT");
		}

		static HttpWebRequest CreateRequest(Uri uri, string sessionID, string method)
		{
			HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
			request.Method = method;
			if (!String.IsNullOrEmpty(sessionID))
				request.Headers.Add(HttpRequestHeader.Cookie, "SessionID=" + sessionID);
			return request;
		}
	}
}
