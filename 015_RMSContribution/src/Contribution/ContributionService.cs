/*
 * Talks to a remote contribution server over HTTP for one contribution at a time, identified by
 * host, id and an auth string sent as an AUTH header. The description and the file list download
 * synchronously into a per-contribution cache folder. Each file transfer starts on its own thread,
 * where a downloader or uploader object starts an asynchronous WebClient transfer. That transfer
 * reports 0, then the client's percentages, then 100 on success through a FileTransferDelegate.
 * The service counts transfers in flight: it raises a counter before the thread starts, and the
 * worker's completion handler lowers it on every outcome. An attachment provider maps editor
 * attachments onto these calls under the work folder's attachments subfolder.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using BelreVo.Interop.BelreVo_API;

using Newtonsoft.Json;

/*
 * USAGE:
   - Initialise ContributionService instance with ContributionHost, ContributionId, and ContributionAuth.
   - You can test the connection to the Contribution Service asynchronously.
   - You can download the description and the file list.
   - You can download, upload, and remove files. Downloads and uploads run asynchronously.
 */
namespace RMSContribution.Contribution
{
	public class ContributionService
	{
		/// <summary>
		/// Counters of transfers in flight, internal so the worker classes can pass them by ref to
		/// Interlocked.Decrement; they are raised before the worker thread starts, so a caller
		/// reading OngoingDownloads right after DownloadAsync already sees the new transfer.
		/// </summary>
		internal int ongoingDownloads = 0;
		internal int ongoingUploads = 0;

		public int OngoingDownloads
		{
			get { return ongoingDownloads; }
		}

		public int OngoingUploads
		{
			get { return ongoingUploads; }
		}

		public string ContributionHost { get; set; }
		public string ContributionId { get; set; }
		public string ContributionAuth { get; set; }
		/// <summary>
		/// Only the background connection test writes this, and only to set it true; a failed or
		/// throwing test leaves the previous value, so callers poll it after TestConnectionAsync.
		/// </summary>
		public bool HasConnected { get; set; }

		/// <summary>
		/// True when host, id and auth are all non-null; it does not check the ';'-separated auth
		/// format that GetWorkDir relies on.
		/// </summary>
		public bool IsReady()
		{
			return ContributionHost != null && ContributionId != null && ContributionAuth != null;
		}

		// Connection

		public void TestConnectionAsync()
		{
			Logger.Info("Testing connection asynchronously.");

			// The test runs on a new thread and this method returns at once; the result appears
			// only through HasConnected.
			ContributionConnectionTest ctest = new ContributionConnectionTest(this);
			Thread t = new Thread(ctest.TestConnection);
			t.Start();
		}

		// Download

		/**
		 * Each editor instance is associated with one contribution request.
		 */
		public string GetWorkDir()
		{
			// Both ID and AUTH
			string authId = this.ContributionAuth.Split(';')[1];
			// The second ';'-separated piece of the auth string names the folder, with '|'
			// replaced by '_', and an auth string with no ';' throws; for example auth "k;ab|cd"
			// with id "42" gives CacheDir\contribution\ab_cd\42.
			authId = authId.Replace("|", "_");

			string path = Settings.CacheDir + "\\contribution\\" + authId + "\\" + this.ContributionId;
			// CreateDirectory leaves an existing folder as it is, so every call both builds the
			// path and makes sure the folder exists.
			Directory.CreateDirectory(path);

			return path;
		}

		public void DownloadContribution(string contributionId, out string localDescriptionFile, out List<ContributionFile> contributionFiles)
		{
			Logger.Info("Downloading contribution \"" + contributionId + "\"");

			// The id is stored before the downloads because GetWorkDir reads the property, not the
			// argument, when choosing where description.rtf goes; later transfers and RemoveFile
			// also use this stored id.
			ContributionId = contributionId;
			this.DownloadDescription(contributionId, out localDescriptionFile);
			this.DownloadFileList(contributionId, out contributionFiles);
		}

		public void DownloadDescription(string contributionId, out string localDescriptionFile)
		{
			Logger.Info("Downloading description for \"" + contributionId + "\"");

			// Downloads synchronously on the caller's thread and replaces any earlier
			// description.rtf in the work folder; network errors propagate as exceptions.
			localDescriptionFile = this.GetWorkDir() + "\\description.rtf";

			WebClient wc = WebClientFactory.GetInstance().Create();
			// Bypassing the cache makes a repeated call fetch the server's current description
			// rather than a cached copy.
			wc.CachePolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache);

			string url = this.ContributionHost + "/contribution/downloadFile.rms";
			url = url + "?contribution=" + contributionId;
			url = url + "&filename=" + "description.rtf";
			url = url + "&type=" + "DESCRIPTION_RTF";

			if (this.ContributionAuth != null)
			{
				wc.Headers.Add("AUTH", this.ContributionAuth);
			}

			wc.DownloadFile(url, localDescriptionFile);
		}

		public void DownloadFileList(string contributionId, out List<ContributionFile> contributionFiles)
		{
			Logger.Info("Downloading list of files for \"" + contributionId + "\"");

			string url = this.ContributionHost + "/contribution/listFiles.rms";
			url = url + "?contribution=" + contributionId;

			WebClient wc = WebClientFactory.GetInstance().Create();

			if (this.ContributionAuth != null)
			{
				wc.Headers.Add("AUTH", this.ContributionAuth);
			}

			wc.CachePolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache);

			// Blocks until the whole body arrives; the body must be a JSON array whose objects map
			// onto ContributionFile.
			string fileListJSON = wc.DownloadString(url);

			contributionFiles = JsonConvert.DeserializeObject<List<ContributionFile>>(fileListJSON);
		}

		public void DownloadAsync(string name, string localFile, string type, FileTransferDelegate fileTransferDelegate)
		{
			Logger.Info("Downloading file \"" + localFile + "\" as \"" + name + "\" (" + type + ")");

			// The counter rises here on the caller's thread; only
			// ContributionDownloader.DownloadFileCompleted lowers it.
			Interlocked.Increment(ref ongoingDownloads);

			// The downloader takes localFile before name, the reverse of this method's parameter
			// order.
			ContributionDownloader cd = new ContributionDownloader(this, localFile, name, type, fileTransferDelegate);
			Thread t = new Thread(cd.DownloadFile);
			t.Start();
		}

		// Upload

		public void UploadDirectory(string dir, string type, FileTransferDelegate fileTransferDelegate)
		{
			Logger.Info("Uploading directory \"" + dir + "\" (" + type + ")");

			// dir names a subfolder of the work folder, e.g. "attachments" gives
			// <work>\attachments\.
			string contributionDir = this.GetWorkDir() + "\\" + dir + "\\";

			// A missing folder is logged and nothing is uploaded; no exception reaches the caller.
			if (!Directory.Exists(contributionDir))
			{
				Logger.Error("Directory \"" + contributionDir + "\" does not exist.", null);

				return;
			}

			// Only files directly in the folder are taken, not subfolders, and each starts its own
			// upload thread, so N files mean N concurrent uploads sharing one delegate.
			string[] files = Directory.GetFiles(contributionDir);

			foreach (string localFile in files)
			{
				// The upload name is the text after the last backslash, the bare file name.
				string name = localFile.Substring(localFile.LastIndexOf("\\") + 1);

				this.UploadFileAsync(localFile, name, type, fileTransferDelegate);
			}
		}

		public void UploadFileAsync(string localFile, string name, string type, FileTransferDelegate fileTransferDelegate)
		{
			Logger.Info("Uploading file \"" + localFile + "\" as \"" + name + "\" (" + type + ")");

			// As for downloads, the counter is raised before the worker thread exists and lowered
			// in ContributionUploader.UploadFileCompleted.
			Interlocked.Increment(ref ongoingUploads);

			ContributionUploader cu = new ContributionUploader(this, localFile, name, type, fileTransferDelegate);
			Thread t = new Thread(cu.UploadFile);
			t.Start();
		}

		// Other

		public void RemoveFile(string name, string type)
		{
			Logger.Info("Removing file \"" + name + "\" (" + type + ")");

			WebClient wc = WebClientFactory.GetInstance().Create();

			// Uses the stored ContributionId; only the file name is URL-escaped.
			string url = this.ContributionHost + "/contribution/removeFile.rms";
			url = url + "?contribution=" + ContributionId;
			url = url + "&filename=" + Uri.EscapeDataString(name);
			url = url + "&type=" + type;

			if (this.ContributionAuth != null)
			{
				wc.Headers.Add("AUTH", this.ContributionAuth);
			}

			// No completion handler is attached, so the server's answer and any error never reach
			// the caller, and the method returns before the removal is done.
			wc.DownloadStringAsync(new Uri(url));
		}

		public ContributionService()
		{

		}
	}

	/// <summary>
	/// Runs on its own thread from TestConnectionAsync; the status request carries no AUTH header
	/// and counts as success only when the body, trimmed of whitespace, is exactly SUCCESS.
	/// </summary>
	class ContributionConnectionTest
	{
		private ContributionService contributionService;

		public ContributionConnectionTest(ContributionService contributionService)
		{
			this.contributionService = contributionService;
		}

		public void TestConnection()
		{
			try
			{
				WebClient wc = WebClientFactory.GetInstance().Create();
				String status = wc.DownloadString(contributionService.ContributionHost + "/statusCheck.rms");
				if (status.Trim() == "SUCCESS")
				{
					contributionService.HasConnected = true;
				}
			}
			catch (Exception e)
			{
				// Every error is logged and swallowed so the thread ends without raising.
				Logger.Error("Error testing connection.", e);
			}
		}
	}

	/// <summary>
	/// Holds the arguments of one download so its methods can serve as a thread entry and as
	/// WebClient event handlers without extra parameters.
	/// </summary>
	class ContributionDownloader
	{
		private ContributionService contributionService;

		private string localFile;
		private string name;
		private string type;
		private FileTransferDelegate fileTransferDelegate;

		public ContributionDownloader(ContributionService contributionService, string localFile, string name, string type, FileTransferDelegate fileTransferDelegate)
		{
			this.contributionService = contributionService;

			this.localFile = localFile;
			this.name = name;
			this.type = type;
			this.fileTransferDelegate = fileTransferDelegate;
		}

		/// <summary>
		/// Runs on the worker thread but only starts the transfer: the thread ends once
		/// DownloadFileAsync returns, and the WebClient raises progress and completion events
		/// later.
		/// </summary>
		public void DownloadFile()
		{
			WebClient wc = WebClientFactory.GetInstance().Create();

			string url = contributionService.ContributionHost + "/contribution/downloadFile.rms";
			url = url + "?contribution=" + contributionService.ContributionId;
			url = url + "&filename=" + Uri.EscapeDataString(name);
			url = url + "&type=" + type;
			if (contributionService.ContributionAuth != null)
			{
				wc.Headers.Add("AUTH", contributionService.ContributionAuth);
			}

			if (fileTransferDelegate != null)
			{
				// Reporting 0 before the request starts lets a listener show the file as pending.
				fileTransferDelegate(localFile, 0);
			}

			wc.DownloadProgressChanged += new DownloadProgressChangedEventHandler(DownloadProgressChanged);
			wc.DownloadFileCompleted += new AsyncCompletedEventHandler(DownloadFileCompleted);
			wc.DownloadFileAsync(new Uri(url), localFile);
		}

		public void DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
		{
			Logger.Debug("Download progress: " + e.ProgressPercentage + "%");

			if (fileTransferDelegate != null)
			{
				fileTransferDelegate(localFile, e.ProgressPercentage);
			}
		}

		public void DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
		{
			try
			{
				// A failed or cancelled download is logged and returns without the final 100, so
				// listeners can take a reported 100 as success.
				if (e.Error != null || e.Cancelled)
				{
					Logger.Error("Download of \"" + localFile + "\" failed.", e.Error);
					return;
				}

				Logger.Debug("Download complete!");

				if (fileTransferDelegate != null)
				{
					fileTransferDelegate(localFile, 100);
				}
			}
			finally
			{
				// The finally block lowers the counter on every outcome, including the early
				// return above.
				Interlocked.Decrement(ref contributionService.ongoingDownloads);
			}
		}
	}

	/// <summary>
	/// Counterpart of ContributionDownloader for uploads: same URL layout and AUTH header, 0 before
	/// starting, client percentages in between, 100 only on success, and the upload counter lowered
	/// on every completion.
	/// </summary>
	class ContributionUploader
	{
		private ContributionService contributionService;

		private string localFile;
		private string name;
		private string type;
		private FileTransferDelegate fileTransferDelegate;

		public ContributionUploader(ContributionService contributionService, string localFile, string name, string type, FileTransferDelegate fileTransferDelegate)
		{
			this.contributionService = contributionService;

			this.localFile = localFile;
			this.name = name;
			this.type = type;
			this.fileTransferDelegate = fileTransferDelegate;
		}

		public void UploadFile()
		{
			WebClient wc = WebClientFactory.GetInstance().Create();

			string url = contributionService.ContributionHost + "/contribution/uploadFile.rms";
			url = url + "?contribution=" + contributionService.ContributionId;
			url = url + "&filename=" + Uri.EscapeDataString(name);
			url = url + "&type=" + type;

			if (contributionService.ContributionAuth != null)
			{
				wc.Headers.Add("AUTH", contributionService.ContributionAuth);
			}

			if (fileTransferDelegate != null)
			{
				fileTransferDelegate(localFile, 0);
			}

			wc.UploadProgressChanged += new UploadProgressChangedEventHandler(UploadProgressChanged);
			wc.UploadFileCompleted += new UploadFileCompletedEventHandler(UploadFileCompleted);
			wc.UploadFileAsync(new Uri(url), localFile);
		}

		public void UploadProgressChanged(object sender, UploadProgressChangedEventArgs e)
		{
			Logger.Debug("Upload progress: " + e.ProgressPercentage + "%");

			if (fileTransferDelegate != null)
			{
				fileTransferDelegate(localFile, e.ProgressPercentage);
			}
		}

		public void UploadFileCompleted(object sender, UploadFileCompletedEventArgs e)
		{
			try
			{
				if (e.Error != null || e.Cancelled)
				{
					Logger.Error("Upload of \"" + localFile + "\" failed.", e.Error);
					return;
				}

				Logger.Debug("Upload complete!");

				if (fileTransferDelegate != null)
				{
					fileTransferDelegate(localFile, 100);
				}
			}
			finally
			{
				Interlocked.Decrement(ref contributionService.ongoingUploads);
			}
		}
	}

	/// <summary>
	/// Maps editor attachments to ATTACHMENT-typed files of the service and keeps local copies in
	/// the work folder's attachments subfolder.
	/// </summary>
	public class ContributionAttachmentProvider : IAttachmentProvider
	{
		private EditorControl editorControl;

		private ContributionService contributionService;

		public ContributionAttachmentProvider(EditorControl editorControl, ContributionService contributionService)
		{
			this.editorControl = editorControl;
			this.contributionService = contributionService;
		}

		/**
		 * This is the temporary directory used for local reference, as well as download/upload to the
		 * repository. "\\attachments\\" is the only (and the same) sub-directory for all files we want to
		 * upload typed ATTACHMENT.
		 */
		public string GetTempDir()
		{
			// The returned path ends in a backslash, so callers append a bare file name.
			string path = this.contributionService.GetWorkDir() + "\\" + "attachments" + "\\";

			Directory.CreateDirectory(path);

			return path;
		}

		/**
		 *  Called when a file is added. If requested, the file is copied into the current temporary
		 *  directory and the local file reference in the Attachment is updated to point to the new path.
		 *  The file is then uploaded.
		 */
		public void Add(Attachment attachment, bool copyToTempDir)
		{
			if (copyToTempDir)
			{
				string tempDir = this.GetTempDir();
				// EnsureInDirectory throws before anything is copied if the attachment name
				// resolves outside the folder.
				string newPath = EnsureInDirectory(tempDir, tempDir + attachment.Name);
				// File.Copy without overwrite throws if a file of that name is already in the
				// folder, and the upload then never starts.
				File.Copy(attachment.LocalFile, newPath);
				// LocalFile is repointed before the upload so the copy, not the source, is sent.
				attachment.LocalFile = newPath;
			}

			// Progress for each attachment goes straight to the editor's UploadAttachmentProgress.
			this.contributionService.UploadFileAsync(attachment.LocalFile, attachment.Name, "ATTACHMENT",
				this.editorControl.UploadAttachmentProgress);
		}

		public void Remove(Attachment attachment)
		{
			this.contributionService.RemoveFile(attachment.Name, "ATTACHMENT");
		}

		/**
		 * Retrieves the attachment asynchronously to attachment.LocalFile.
		 */
		public void RetrieveAsync(Attachment attachment, RetrieveComplete retrieveComplete)
		{
			// Same folder as GetTempDir but without the trailing backslash, which is added back
			// below.
			string path = this.contributionService.GetWorkDir() + "\\" + "attachments";

			Directory.CreateDirectory(path);

			// LocalFile is set before the transfer starts, so the file is complete at this path
			// only after the download finishes.
			attachment.LocalFile = EnsureInDirectory(path, path + "\\" + attachment.Name);

			// The wrapper adds the completion callback on top of the editor's progress reporting.
			DownloadProgressDelegate dpd = new DownloadProgressDelegate(this.editorControl, retrieveComplete);
			this.contributionService.DownloadAsync(attachment.Name, attachment.LocalFile, "ATTACHMENT",
				dpd.DownloadProgress);
		}

		private static string EnsureInDirectory(string directory, string file)
		{
			// The base path is normalised to exactly one trailing backslash so a sibling such as
			// ...\attachmentsX\a.txt does not pass for ...\attachments, and the check ignores
			// case; e.g. <dir>\..\b.txt resolves to the parent folder and throws. The original
			// string, not its full path, is returned.
			string basePath = Path.GetFullPath(directory).TrimEnd('\\', '/') + "\\";
			if (!Path.GetFullPath(file).StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
			{
				throw new ArgumentException("File \"" + file + "\" is not located in \"" + directory + "\".");
			}
			return file;
		}
	}

	/// <summary>
	/// Adapts the two-argument transfer delegate to the editor's progress display and a retrieval
	/// callback.
	/// </summary>
	class DownloadProgressDelegate
	{
		private EditorControl editorControl;
		RetrieveComplete retrieveComplete;

		public DownloadProgressDelegate(EditorControl editorControl, RetrieveComplete retrieveComplete)
		{
			this.editorControl = editorControl;
			this.retrieveComplete = retrieveComplete;
		}

		public void DownloadProgress(string localFile, int progress)
		{
			// A progress of exactly 100 counts as the end of the retrieval; retrieveComplete runs
			// before the editor sees that 100 and is called directly, not through the control.
			if (progress == 100)
			{
				retrieveComplete();
			}

			// Must call the Controls method in order to transfer control to UI thread.
			this.editorControl.DownloadAttachmentProgress(localFile, progress);
		}
	}
}
