/*
 * Hosts a LogicExpression in a 300 by 300 dialog titled Annotation Logic, and passes the OK click
 * to that expression before returning true.
 */
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    internal class AnnotationLogicDialogViewModel :BaseDialogViewModel
    {
        readonly LogicExpression _Content;
        public LogicExpression Content
        {
            get { return _Content; }
        }

        /// <summary>
        /// Builds its own ServiceProvider for the base class instead of taking one from the caller.
        /// </summary>
        public AnnotationLogicDialogViewModel(LogicExpression content)
        : base(new ServiceProvider())
        {
            _Content = content;
            Width = 300;
            Height = 300;
            Title = "Annotation Logic";
        }

        public override bool OnOkayClick()
        {
            Content.OkButton_Click();

            return true;
        }
    }
}
