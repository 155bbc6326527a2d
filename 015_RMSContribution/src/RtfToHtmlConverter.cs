/*
 * Turns RTF text into HTML by loading it into a WPF RichTextBox and writing the document's inline
 * images to an output folder. It then saves the document as XAML and passes its inner content,
 * wrapped again in a FlowDocument element, to HtmlFromXamlConverter. Image files are written as a
 * side effect of every conversion.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Imaging;
using BelreVo.Interop.BelreVo_API;

namespace RMSContribution
{
	public class RtfToHtmlConverter
	{
		// This format allows to fit just piece of XAML into a valid FlowDocument and process it correctly.
		private const string FlowDocumentFormat = "<FlowDocument>{0}</FlowDocument>";

		private string outputDirectory;

		public RtfToHtmlConverter(string outputDirectory)
		{
			this.outputDirectory = outputDirectory;
		}

		public string ConvertRtfToHtml(string rtfText, bool asFullDocument)
		{
			return HtmlFromXamlConverter.ConvertXamlToHtml(String.Format(FlowDocumentFormat, ConvertRtfToXaml(rtfText)), asFullDocument);
		}

		/// <summary>
		/// The one-argument form always asks for a full HTML document.
		/// </summary>
		public string ConvertRtfToHtml(string rtfText)
		{
			return ConvertRtfToHtml(rtfText, true);
		}

		/// <summary>
		/// Creates a WPF control, so it must run on an STA thread; null or empty RTF returns an
		/// empty string, which becomes an empty FlowDocument.
		/// </summary>
		private string ConvertRtfToXaml(string rtfText)
		{
			RichTextBox richTextBox = new RichTextBox();
			if (String.IsNullOrEmpty(rtfText))
			{
				return "";
			}
			TextRange textRange = new TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd);
			using (MemoryStream rtfMemoryStream = new MemoryStream())
			{
				using (StreamWriter rtfStreamWriter = new StreamWriter(rtfMemoryStream))
				{
					rtfStreamWriter.Write(rtfText);
					rtfStreamWriter.Flush();
					rtfMemoryStream.Seek(0, SeekOrigin.Begin);

					textRange.Load(rtfMemoryStream, DataFormats.Rtf);
				}
			}

			// Extract Images
			FlowDocument flowDocument = richTextBox.Document;
			ExtractImages(flowDocument);

			using (MemoryStream xamlMemoryStream = new MemoryStream())
			{
				System.Windows.Markup.XamlWriter.Save(richTextBox.Document, xamlMemoryStream);
				xamlMemoryStream.Seek(0, SeekOrigin.Begin);

				using (StreamReader sroxaml = new StreamReader(xamlMemoryStream))
				{
					// XamlWriter output is wrapped in a T root so it parses as one element; the
					// reader then moves to the FlowDocument element and returns only its children,
					// which ConvertRtfToHtml wraps again.
					System.Xml.XmlReader xmlReader = System.Xml.Linq.XElement.Parse(String.Format("<T>{0}</T>", sroxaml.ReadToEnd())).CreateReader();
					xmlReader.MoveToContent();
					xmlReader.ReadToDescendant("FlowDocument");
					return xmlReader.ReadInnerXml();
				}
			}
		}

		private void ExtractImages(FlowDocument flowDocument)
		{
			// Only images sitting directly in top-level paragraphs are written; the exact type
			// checks skip lists, tables, sections and subclasses.
			foreach (Block block in flowDocument.Blocks)
			{
				if (block.GetType() == typeof(Paragraph))
				{
					foreach (Inline inline in ((Paragraph)block).Inlines)
					{
						if (inline.GetType() == typeof(InlineUIContainer))
						{
							InlineUIContainer inlineUIContainer = (InlineUIContainer)inline;
							if (inlineUIContainer.Child.GetType() == typeof(Image))
							{
								Image image = (Image)inlineUIContainer.Child;
								BitmapImage imageSource = (BitmapImage)image.Source;
								byte[] imageByteArray = GetImageByteArray(imageSource);
								// The file name is the image source string appended to
								// outputDirectory with no separator, so outputDirectory must end
								// in one.
								File.WriteAllBytes(outputDirectory + imageSource.UriSource.OriginalString, imageByteArray);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Re-encodes the bitmap as BMP whatever its original format.
		/// </summary>
		private byte[] GetImageByteArray(BitmapImage src)
		{
			MemoryStream ms = new MemoryStream();
			BmpBitmapEncoder encoder = new BmpBitmapEncoder();
			encoder.Frames.Add(BitmapFrame.Create(src));
			encoder.Save(ms);
			ms.Flush();

			return ms.ToArray();
		}
	}
}
