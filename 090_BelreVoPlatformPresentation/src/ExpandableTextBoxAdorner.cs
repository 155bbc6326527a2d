namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Documents;
    using System.Windows.Media;

    /// <summary>
    /// Used to give the illusion that the parent textbox is an expanding textbox
    /// </summary>
    internal class ExpandableTextBoxAdorner : Adorner
    {
        /// <summary>
        /// Used to store the TextBox that will override the parent TextBox when an event is fired
        /// </summary>
        private TextBox _adornerTextBox;

        /// <summary>
        /// Initializes a new instance of the <see cref="ExpandableTextBoxAdorner"/> class.
        /// </summary>
        /// <param name="adornedElement">The parent textbox</param>
        public ExpandableTextBoxAdorner(UIElement adornedElement)
            : base(adornedElement)
        {
        }

        /// <summary>
        /// Gets or sets the TextBox being used to override the original adorned TextBox
        /// </summary>
        public TextBox AdornerTextBox
        {
            get => this._adornerTextBox;
            set
            {
                // The old box is removed from the visual tree before a new one is added, so a box
                // never has two visual parents.
                if (this._adornerTextBox != null)
                {
                    this.RemoveVisualChild(this._adornerTextBox);
                }

                this._adornerTextBox = value;

                if (this._adornerTextBox != null)
                {
                    this.AddVisualChild(this._adornerTextBox);
                }
            }
        }

        /// <summary>
        /// Gets the number of visual children, which is always the single adorner textbox
        /// </summary>
        protected override int VisualChildrenCount => 1;

        /// <summary>
        /// Gets the visual child that belongs to the index passed
        /// </summary>
        /// <param name="index">The index of the visual child</param>
        /// <returns>Adorned texbox</returns>
        protected override Visual GetVisualChild(int index)
        {
            if (index != 0)
            {
                throw new ArgumentOutOfRangeException();
            }

            return this._adornerTextBox;
        }

        /// <summary>
        /// Measure the adorner textbox and return the size desired
        /// </summary>
        /// <param name="constraint">The avaliable size the textbox should occupy</param>
        /// <returns>Desired size for adorner textbox</returns>
        protected override Size MeasureOverride(Size constraint)
        {
            // The inner box is measured against the adorner's available space, so ExpandedWidth
            // and ExpandedHeight can make it bigger than the original control.
            this._adornerTextBox.Measure(constraint);
            this.InvalidateVisual();
            return this._adornerTextBox.DesiredSize;
        }

        /// <summary>
        /// This method arranges the adorner textbox over the original textbox
        /// </summary>
        /// <param name="finalsize">The desired size of the adorner textbox</param>
        /// <returns>Size of the viewable area for adorner textbox</returns>
        protected override Size ArrangeOverride(Size finalsize)
        {
            // The box is placed at the top-left of the adorned control and grows right and down
            // from there.
            this._adornerTextBox.Arrange(new Rect(new Point(0.0d, 0.0d), finalsize));
            this.InvalidateVisual();
            return new Size(this._adornerTextBox.ActualWidth, this._adornerTextBox.ActualHeight);
        }

        protected override void OnInitialized(EventArgs e)
        {
            // The adorner itself does not take focus, so keyboard focus always reaches the inner
            // box.
            this.Focusable = false;
        }
    }
}
