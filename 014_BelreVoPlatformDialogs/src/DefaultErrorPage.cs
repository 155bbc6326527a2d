namespace BelreVo.Platform.Dialogs
{
    using System;
    using System.Runtime.Remoting.Messaging;
    using global::System.CodeDom.Compiler;

    /// <summary>
    /// Template that renders the HTML page shown when a dialog fails to load its page,
    /// with the HTTP status code passed in through session data.
    /// </summary>
    [GeneratedCode("Microsoft.VisualStudio.TextTemplating", "10.0.0.0")]
    public class DefaultErrorPage : DefaultErrorPageBase
    {
        private int _ErrorCodeField;
        /// <summary>
        /// Create the template output
        /// </summary>
        public virtual string TransformText()
        {
            this.Write("\r\n");
            this.Write("\r\n");
            this.Write("\r\n");
            this.Write("\r\n<!DOCTYPE html>\r\n<html>\r\n<head>\r\n");
            this.Write("<title>\r\n");
            this.Write("Error Dialog\r\n</title>\r\n<style>\r\n");
            this.Write(@"  html, body {
	height: 100%;
	width: 100%;
	background: white;
  }

  body {
	margin: 0px;
  }

  div {
	box-sizing: border-box;
  }

  #Errors {
	display: table;
	height: 100%;
	width: 100%;
  }

  #ErrorText {
	display: table-cell;
    text-align: center;
    vertical-align: middle;
	font-family: Arial, Helvetica, sans-serif;
	font-size: 16px;
  }

");
            this.Write(@"  .error-dialog-container {
	height: 100%;
	width: 100%;
	background: -webkit-gradient(linear, left top, left bottom, color-stop(0, #FFFFFF), color-stop(1, #EFF8FB));
	padding: 15px 12px 12px 12px;
	box-sizing: border-box;
	overflow: hidden;
  }

  .error-dialog-emphasis {
	color: #FFCC00;
	font-weight: bold;
  }

  .error-dialog-tile {
	border: 1px;
	border-style: solid;
	border-color: #C8C8C8;
	-webkit-box-shadow: 0px 0px 10px 0px rgba(200,200,200,1);
	background: white;
	height: 100%;
  }

  .error-dialog-wrap {
	width: 100%;
	height: 100%;
	display: table;
  }

  .error-dialog-top-wrap, 
  .error-dialog-bot-wrap {
	display: table-row;
  }

  .error-dialog-top, 
  .error-dialog-bot {
	display: table-cell;
  }

  .error-dialog-top {
	height: 100%;
	padding-bottom: 10px;
  }

  .error-dialog-bot {
	height: auto;
  }

  .error-dialog-buttons {
  }

  #OK_BTN {
	float: right;
	font-family: Arial, Helvetica, sans-serif;
	font-size: 11px;
  }

");
            this.Write(".btn {\r\n  font-size: 11px;\r\n  line-height: 16px;\r\n  display: inline-block;\r\n  min-width: 60px;\r\n  padding: 0px 5px;\r\n  line-height: 18px;\r\n  text-align: center;\r\n  " +
                    "vertical-align: middle;\r\n  cursor: pointer;\r\n  -webkit-user-select: none;\r\n  color: black;\r\n  border: 1px solid #afafaf;\r\n  backgroun" +
                    "d-image: -webkit-gradient(linear, left 0%, left 100%, from(white), to(#e1e1e1));\r\n  background-image: -webkit-linear-gradient(top, white, 0%" +
                    ", #e1e1e1, 100%);\r\n  background-image: -moz-linear-gradient(top, white 0%, #e1e1e1 100%);\r\n  background-image: linear-g" +
                    "radient(to bottom, white 0%, #e1e1e1 100%);\r\n  background-repeat: repeat-x;\r\n  filter: progid:DXImageTransform.Microsoft.gradien" +
                    "t(startColorstr=\'#FFFFFFFF\', endColorstr=\'#FFE1E1E1\', GradientType=0); }\r\n  .btn:hover {\r\n    color: black;\r\n    text-de" +
                    "coration: none;\r\n    border: 1px solid #6fb7ff;\r\n    background-image: -webkit-gradient(linear, left 0%, left 100%, from(white" +
                    "), to(#b1dbea));\r\n    background-image: -webkit-linear-gradient(top, white, 0%, #b1dbea, 100%);\r\n    background-image: -moz-l" +
                    "inear-gradient(top, white 0%, #b1dbea 100%);\r\n    background-image: linear-gradient(to bottom, white 0%, #b1dbea 100%);\r\n " +
                    "   background-repeat: repeat-x;\r\n    filter: progid:DXImageTransform.Microsoft.gradient(startColorstr=\'#FFFFFFFF\', e" +
                    "ndColorstr=\'#FFB1DBEA\', GradientType=0); }\r\n  .btn.active, .btn:active {\r\n    outline: 0;\r\n    border: 1px solid #" +
                    "6fb7ff;\r\n    background-image: -webkit-gradient(linear, left 0%, left 100%, from(#6fb7ff), to(#b1dbea));\r\n    background" +
                    "-image: -webkit-linear-gradient(top, #6fb7ff, 0%, #b1dbea, 100%);\r\n    background-image: -moz-linear-gradient(top, #6fb7ff 0" +
                    "%, #b1dbea 100%);\r\n    background-image: linear-gradient(to bottom, #6fb7ff 0%, #b1dbea 100%);\r\n    backgr" +
                    "ound-repeat: repeat-x;\r\n    filter: progid:DXImageTransform.Microsoft.gradient(startColorstr=\'#FF6FB7FF\', endColorstr=\'" +
                    "#FFB1DBEA\', GradientType=0); }\r\n  .btn.disabled, .btn:disabled, .btn[disabled] {\r\n    cursor: default;\r\n    border: 1p" +
                    "x solid #afafaf;\r\n    background-image: -webkit-gradient(linear, left 0%, left 100%, from(white), to(#e1e1e1));\r\n    back" +
                    "ground-image: -webkit-linear-gradient(top, white, 0%, #e1e1e1, 100%);\r\n    background-image: -moz-linear-gradient(to" +
                    "p, white 0%, #e1e1e1 100%);\r\n    background-image: linear-gradient(to bottom, white 0%, #e1e1e1 100%);\r\n    backgroun" +
                    "d-repeat: repeat-x;\r\n    filter: progid:DXImageTransform.Microsoft.gradient(startColorstr=\'#FFFFFFFF\', endColorstr" +
                    "=\'#FFE1E1E1\', GradientType=0); }\r\n\r\n</style>\r\n</head>\r\n\r\n<body>\r\n<div class=\"error-dialog-container\">\r\n\t<d" +
                    "iv class=\"error-dialog-wrap\">\r\n\t\t<div class=\"error-dialog-top-wrap\">\r\n\t\t\t<div class=\"error-dialog-top\">\r\n\t" +
                    "\t\t\t<div class=\"error-dialog-tile\">\r\n\t\t\t\t\t<div id=\"Errors\">\r\n\t\t\t\t\t\t<div id=\"ErrorText\">\r\n\t\t\t\t\t" +
                    "\t\tDialog failed to load the page with HTTP status code <span class=\"error-dialog-emphasis\">");
            this.Write(this.ToStringHelper.ToStringWithCulture(this.ErrorCode));
            this.Write("</span>.\r\n\t\t\t\t\t\t</div>\r\n\t\t\t\t\t</div>\r\n\t\t\t\t</div>\r\n\t\t\t</div>\r\n\t\t</div>\r\n\t\t<div class=\"error" +
                    "-dialog-bot-wrap\">\r\n\t\t\t<div class=\"error-dialog-bot\">\r\n\t\t\t\t<div class=\"error-dialog-buttons\">\r\n\t\t\t\t\t<" +
                    "button id=\"OK_BTN\" class=\"btn\">OK</button>\r\n\t\t\t\t</div>\r\n\t\t\t</div>\r\n\t\t</div>\r\n\t</div>\r\n</div>\r\n<!--" +
                    " ReSharper disable UseOfImplicitGlobalInFunctionScope -->\r\n<!-- ReSharper disable PossiblyUnassignedProperty -->\r\n<" +
                    "script>\r\n\twindow.onload = function() {\r\n\t\tvar isMp = FDS.promise;\r\n\t\tvar okBtn = document.getElementById(\'OK_BTN\');\r" +
                    "\n\r\n\t    if (isMp) {\r\n\t\t   FDS.promise.controller.dialog.getStatusCode().then(function(statusCode) {\r\n\t\t      okBtn.onclick" +
                    " = function() {\r\n\t\t          FDS.promise.controller.dialog.setDialogResults([\'error\', \'ok\', statusCode.toString()])\r\n\t\t  " +
                    "            .then(FDS.promise.controller.dialog.close);\r\n\t\t      };\r\n\r\n\t\t       FDS.promise.controller.dialog.interceptCl" +
                    "ose = function() {\r\n\t\t           FDS.promise.controller.dialog.setDialogResults([\'error\', \'ok\', statusCode.toString()]" +
                    ")\r\n\t\t\t\t   .then(FDS.promise.controller.dialog.close);\r\n\r\n\t\t           return true;\r\n\t\t       };\r\n\r\n\t\t \t  return" +
                    " FDS.promise.controller.dialog.setTheme(\'BelreVo\', \'Quartz\');\r\n\t\t   }).then(FDS.promise.controller.dialog.show);\r\n\t    } e" +
                    "lse {\r\n\t  \t   var setResults = function() {\r\n\t\t\t var statusCode = FDS.controller.dialog.getStatusCode();\r\n\t\t\t FDS.controller" +
                    ".dialog.dialogResults = [\'error\', \'ok\', statusCode.toString()];\r\n\t\t\t FDS.controller.dialog.close();\r\n\t\t   };\r\n\r\n\t\t   ok" +
                    "Btn.onclick = setResults;\r\n\t\t   FDS.controller.dialog.interceptClose = setResults;\r\n\t\t   FDS.controller.dialog.setTheme(\'" +
                    "BelreVo\',\'Quartz\');\r\n\t\t   FDS.controller.dialog.show();\r\n\t\t}\r\n\r\n\t\tdocument.onkeyup = function(event) {\r\n\t\t    var escap" +
                    "eKeyCode = 27;\r\n\t\t    var enterKeyCode = 13;\r\n\t\t    if (event.keyCode === escapeKeyCode || event.keyCode === enterKeyCo" +
                    "de)\r\n\t\t        okBtn.click();\r\n\t\t}\r\n\t};\r\n</script>\r\n</body>\r\n\r\n</html>");
            return this.GenerationEnvironment.ToString();
        }
        private int ErrorCode
        {
            get
            {
                return this._ErrorCodeField;
            }
        }
        public virtual void Initialize()
        {
            if ((this.Errors.HasErrors == false))
            {
                bool sessionInitialized = false;
                if ((this.Session.ContainsKey("ErrorCode") == true))
                {
                    if ((typeof(int).IsAssignableFrom(this.Session["ErrorCode"].GetType()) == false))
                    {
                        this.Error("The type \'System.Int32\' of the parameter \'ErrorCode\' did not match the type of the data passed" +
                                " to the template.");
                    }
                    else
                    {
                        this._ErrorCodeField = ((int)(this.Session["ErrorCode"]));
                        sessionInitialized = true;

                    }
                }
                if ((sessionInitialized == false))
                {
                    object data = CallContext.LogicalGetData("ErrorCode");
                    if ((data != null))
                    {
                        if ((typeof(int).IsAssignableFrom(data.GetType()) == false))
                        {
                            this.Error("The type \'System.Int32\' of the parameter \'ErrorCode\' did not match the type of the data passed" +
                                    " to the template.");
                            return;
                        }
                        this._ErrorCodeField = ((int)(data));
                    }
                }
            }
        }
    }
}
