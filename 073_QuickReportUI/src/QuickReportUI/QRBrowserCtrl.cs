/*
 * Serves the browser page's requests while the browser dialog is open. HandleQRRequest decodes
 * each JSON request and sends it to a read branch or a write branch based on getValue. Reads
 * return the stored option JSON, a file's data found by keyword, or the remote config query.
 * Writes update the same OptQRBrowser object that FctCommandImpl serializes as reportopt after the
 * dialog closes. When a write carries a non-empty status, it becomes the clicked id and the dialog
 * is closed.
 */
using BelreVo.Platform.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using Newtonsoft.Json;


namespace QuickReportUI
{
    class QRBrowserCtrl
    {
        OptQRBrowser optQRBrowser;
        QRBrowserDlg qrBrowserDlg;

        public QRBrowserCtrl(OptQRBrowser optQRBrowser_, QRBrowserDlg qrBrowserDlg_)
        {
            optQRBrowser = optQRBrowser_;
            qrBrowserDlg = qrBrowserDlg_;
        }

        /// <summary>
        /// A getValue of 1 reads, 0 writes, and anything else, including the constructor's -1 when
        /// the field is absent, returns an empty string.
        /// </summary>
        public void HandleQRRequest(string sInput, ref object result)
        {
            QRBrowserJsonRequest browserJsonRequest = JsonConvert.DeserializeObject<QRBrowserJsonRequest>(sInput, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });

            if (browserJsonRequest.getValue == 1)
            {
                SendDataToBrowser(browserJsonRequest, ref result);
            }

            else if (browserJsonRequest.getValue == 0)
            {
                SaveDataFromBrowser(browserJsonRequest, ref result);
            }

            else
            {
                result = JavaScriptObjectBuilder.FromObject("");
            }

        }

        void SendOptionToBrowser(ref object result)
        {

            result = JavaScriptObjectBuilder.FromObject(optQRBrowser.BrowserOption.JsonReportOption);
        }

        void SendPositionToBrowser(ref object result)
        {
            //Obsolete
            result = JavaScriptObjectBuilder.FromObject("");

        }

        /// <summary>
        /// Keyword matching ignores case and uses the first match, so a request for "Data" finds a
        /// file stored as "data". An empty filename or no match returns "".
        /// </summary>
        void SendFileToBrowser(QRBrowserJsonRequest browserJsonRequest, ref object result)
        {
            if (string.IsNullOrEmpty(browserJsonRequest.filename))
            {
                result = JavaScriptObjectBuilder.FromObject("");
                return;
            }
            // The Files list must have been supplied in the report options, since it is used here
            // without a null check.
            int limit = optQRBrowser.BrowserOption.Files.Count;
            for (int i = 0; i < limit; i++)
            {
                if (string.Compare(optQRBrowser.BrowserOption.Files[i].Keyword, browserJsonRequest.filename, true) == 0)
                {
                    result = JavaScriptObjectBuilder.FromObject(optQRBrowser.BrowserOption.Files[i].Data);
                    return;
                }

            }
            result = JavaScriptObjectBuilder.FromObject("");

        }

        void SendRemoteConfigQueryToBrowser(ref object result)
        {


            result = JavaScriptObjectBuilder.FromObject(optQRBrowser.BrowserOption.RemoteConfigQuery);

        }

        /// <summary>
        /// Type names are compared with case counting. Empty, "option" and any unrecognized type
        /// all return the option JSON.
        /// </summary>
        void SendDataToBrowser(QRBrowserJsonRequest browserJsonRequest, ref object result)
        {
            if (string.IsNullOrEmpty(browserJsonRequest.type)) //empty, assume option
            {
                SendOptionToBrowser(ref result);
            }
            else if (browserJsonRequest.type.Equals("position"))
            {
                SendPositionToBrowser(ref result);

            }
            else if (browserJsonRequest.type.Equals("file"))
            {
                SendFileToBrowser(browserJsonRequest, ref result);

            }



            else if (browserJsonRequest.type.Equals("option"))
            {
                SendOptionToBrowser(ref result);
            }
            else if (browserJsonRequest.type.Equals("remoteConfigQuery"))
            {
                SendRemoteConfigQueryToBrowser(ref result);
            }
            else //undef
            {
                SendOptionToBrowser(ref result);
            }
        }

        void SaveOptionFromBrowser(string optionData)
        {
            optQRBrowser.BrowserOption.JsonReportOption = optionData;
        }

        /// <summary>
        /// An existing keyword, matched without regard to case, has its data overwritten and is
        /// marked dirty. A new keyword is appended with IsDirty left false. A null data value or an
        /// empty filename changes nothing.
        /// </summary>
        void SaveFileFromBrowser(QRBrowserJsonRequest browserJsonRequest)
        {
            if (browserJsonRequest.data == null)
                return;

            if (string.IsNullOrEmpty(browserJsonRequest.filename))
            {
                return;
            }

            int limit = optQRBrowser.BrowserOption.Files.Count;
            for (int i = 0; i < limit; i++)
            {
                //the filename match, we save this file content
                if (string.Compare(optQRBrowser.BrowserOption.Files[i].Keyword, browserJsonRequest.filename, true) == 0)
                {
                    optQRBrowser.BrowserOption.Files[i].Data = browserJsonRequest.data;
                    optQRBrowser.BrowserOption.Files[i].IsDirty = true;
                    return;
                }

            }


            //This file id is not registered, we register it and save the content
            QRBrowserFile qrBrowserFile = new QRBrowserFile();
            qrBrowserFile.Keyword = browserJsonRequest.filename;
            qrBrowserFile.Data = browserJsonRequest.data;
            optQRBrowser.BrowserOption.Files.Add(qrBrowserFile);
        }

        /// <summary>
        /// The clicked id is stored before the dialog closes, so FctCommandImpl reads it once
        /// ShowDialog returns. Close is marshalled to the dialog's thread through its dispatcher.
        /// </summary>
        void SaveStatusFromBrowser(string status)
        {
            if (string.IsNullOrEmpty(status))
                return;

            optQRBrowser.DlgOptionViewModel.stClickedId = status;
            qrBrowserDlg.CleanUpDeps();

            qrBrowserDlg.Dispatcher.Invoke(new System.Windows.Forms.MethodInvoker(delegate()
            {

                //invoke this to continue
                qrBrowserDlg.Close();

            }));
        }

        //Save the data received from browser
        void SaveDataFromBrowser(QRBrowserJsonRequest browserJsonRequest, ref object result)
        {
            // An empty type with an empty option returns early, and any type other than file or
            // option also returns early. In those cases a status is not applied and the dialog
            // stays open.
            if (string.IsNullOrEmpty(browserJsonRequest.type)) //empty, assume option
            {

                if (string.IsNullOrEmpty(browserJsonRequest.option)) //empty, assume option
                    return;

                SaveOptionFromBrowser(browserJsonRequest.option);

            }

            else if (browserJsonRequest.type.Equals("file"))
            {
                SaveFileFromBrowser(browserJsonRequest);
            }

            else if (browserJsonRequest.type.Equals("option"))
            {
                // Unlike the empty-type branch, this stores the option even when it is null or
                // empty.
                SaveOptionFromBrowser(browserJsonRequest.option);
            }
            else
                return; //we don't save them as of now


            SaveStatusFromBrowser(browserJsonRequest.status);


        }
    }
}
