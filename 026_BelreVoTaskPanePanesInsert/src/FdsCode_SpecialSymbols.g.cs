namespace BelreVo.TaskPane.Panes.Insert {
    /// <summary>
    /// OutputterBase
    /// </summary>
    public abstract class OutputterBase
    {
        public abstract bool Execute();
        
        protected OutputterBase()
        {
        }
        
        protected OutputterBase(ViewModels.InsertControlViewModelBase vm, IOutputGenerator outputGenerator, OutputUsageLogger outputUsageLogger)
        {
            this._vm = vm;
            this._outputGenerator = outputGenerator;
            this._outputUsageLogger = outputUsageLogger;
        }
        
        protected readonly ViewModels.InsertControlViewModelBase _vm;
        
        protected readonly IOutputGenerator _outputGenerator;
        
        protected readonly OutputUsageLogger _outputUsageLogger;
        
        protected bool DisplayOverwriteMessage(string message)
        {
            if (string.IsNullOrEmpty(message))
            {
                this.DisplayFailureMessage();
                return false;
            }
            else
            {
                string[] btns = new string[] {
                            global::BelreVo.TaskPane.Panes.Insert.Properties.Resources.OutputterOverwriteBtn, 
                            global::BelreVo.TaskPane.Panes.Insert.Properties.Resources.OK};
                uint result = TaskPane.Lib.FdsMessageBox.Show(message, btns, ((uint)(1)), ((uint)(1)));
                if ((result == 0))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
        
        protected virtual void DisplayFailureMessage()
        {
            string message = global::BelreVo.TaskPane.Panes.Insert.Properties.Resources.OutputterDefaultFailureMsg;
            this.DisplayFailureMessage(message);
        }
        
        protected virtual void DisplayFailureMessage(string message)
        {
            if (string.IsNullOrEmpty(message))
            {
                this.DisplayFailureMessage();
            }
            else
            {
                TaskPane.Lib.FdsMessageBox.Show(message);
            }
        }
        
        [global::System.SerializableAttribute()]
        protected class OutputException : System.Exception
        {
            
            public OutputException()
            {
            }
            
            public OutputException(string message) : 
                    base(message)
            {
            }
            
            public OutputException(string message, System.Exception inner) : 
                    base(message, inner)
            {
            }
            
            protected OutputException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : 
                    base(info, context)
            {
            }
        }
    }
}
