using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace Kentico.CMS.CMSOutputFilter
{
	/// <summary>
	/// Response filter that resolves the URLs starting with ~/ in the src, href, action and
	/// background attributes of the page output to the application path. Content edited in the CMS
	/// (and the generated transformations) refers to the application root by ~/.
	/// Set as Response.Filter = new OutputFilter(Response.Filter).
	/// </summary>
	public class OutputFilter : Stream
	{
		#region "Variables"

		private Stream mOutput;
		private MemoryStream mBuffer = new MemoryStream();
		private string mApplicationPath;

		private static Regex mUrlRegex = new Regex("((?:src|href|action|background)\\s*=\\s*[\"']?)~/", RegexOptions.IgnoreCase | RegexOptions.Compiled);

		#endregion


		/// <summary>
		/// Creates the filter in front of the given response stream.
		/// </summary>
		/// <param name="output">Stream the filtered output goes to</param>
		public OutputFilter(Stream output)
		{
			mOutput = output;
			mApplicationPath = (HttpContext.Current != null) ? HttpContext.Current.Request.ApplicationPath : "/";
		}


		/// <summary>
		/// Replaces ~/ at the start of the URL attributes with the application path, e.g. with
		/// application path /cms, src="~/files/a.gif" gives src="/cms/files/a.gif".
		/// </summary>
		/// <param name="html">HTML</param>
		/// <param name="applicationPath">Application path</param>
		public static string ResolveUrls(string html, string applicationPath)
		{
			string root = (applicationPath + "").TrimEnd('/') + "/";
			return mUrlRegex.Replace(html, "${1}" + root.Replace("$", "$$"));
		}


		#region "Stream members"

		public override void Write(byte[] buffer, int offset, int count)
		{
			mBuffer.Write(buffer, offset, count);
		}


		/// <summary>
		/// Passes the output collected so far through the filter.
		/// </summary>
		public override void Flush()
		{
			if (mBuffer.Length > 0)
			{
				Encoding encoding = (HttpContext.Current != null) ? HttpContext.Current.Response.ContentEncoding : Encoding.UTF8;
				byte[] data = encoding.GetBytes(ResolveUrls(encoding.GetString(mBuffer.ToArray()), mApplicationPath));
				mOutput.Write(data, 0, data.Length);
				mBuffer.SetLength(0);
			}
			mOutput.Flush();
		}


		public override void Close()
		{
			Flush();
			mOutput.Close();
		}


		public override bool CanRead
		{
			get { return false; }
		}

		public override bool CanSeek
		{
			get { return false; }
		}

		public override bool CanWrite
		{
			get { return true; }
		}

		public override long Length
		{
			get { return mBuffer.Length; }
		}

		public override long Position
		{
			get { return mBuffer.Position; }
			set { throw new NotSupportedException(); }
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			throw new NotSupportedException();
		}

		public override long Seek(long offset, SeekOrigin origin)
		{
			throw new NotSupportedException();
		}

		public override void SetLength(long value)
		{
			throw new NotSupportedException();
		}

		#endregion
	}
}
