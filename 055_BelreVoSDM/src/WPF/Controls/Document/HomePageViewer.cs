/*
 * Shows a WPF home page inside a Windows Forms ElementHost that becomes the viewer's child, with
 * the document view model as the page's data context. InitializeViewer builds this tree and binds
 * the document to the viewer. When the WPF page raises Loaded, the viewer reports that loading has
 * finished and that the document changed. Focus queries and focus requests go to the host, and
 * failures anywhere are logged rather than thrown.
 */
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.ViewModels.Document;
using System;
using System.Windows;
using EvtaTra.Utilities;


namespace BelreVo.SDM.WPF.Controls.Document
{
  public class HomePageViewer : DocumentViewer
  {
    public HomePageViewer(DocumentViewModel document) : base(document)
    {
    }

    public override bool DoesInnerControlHasFocus
    {
      get
      {
        return host.Focused;
      }
    }

    public override void FocusOnInnerControl()
    {
      try
      {
        host.Focus();
      }
      catch (Exception e)
      {
        Logger.LogError(e);
      }
    }

    private SdmHomePage homePage { get; set; }

    private System.Windows.Forms.Integration.ElementHost host { get; set; }

    /// <summary>
    /// The data context is set before the page is hosted, and the Loaded handler is attached before
    /// the document binds to this viewer.
    /// </summary>
    protected override void InitializeViewer()
    {
      try
      {
        homePage = new SdmHomePage();
        homePage.DataContext = Document;
        host = new System.Windows.Forms.Integration.ElementHost();
        host.Child = homePage;
        host.BackColor = System.Drawing.Color.White;
        Child = host;
        homePage.Loaded += HomePage_Loaded;
        Document.BindToDocumentViewer(this);
      }
      catch (Exception e)
      {
        Logger.LogError(e);
      }
    }

    private void HomePage_Loaded(object sender, RoutedEventArgs e)
    {
      try
      {
        OnDocumentLoadingFinished();
        OnDocumentChanged(LinkDocumentType.Unknown, null, null);
      }
      catch (Exception er)
      {
        Logger.LogError(er);
      }
    }

    public override string GetDocumentTitle()
    {
      return "Home Page";
    }


    public void Dispose()
    {
      try
      {
        Dispose(true);
      }
      catch (Exception e)
      {
        Logger.LogError(e);
      }
    }
  }
}
