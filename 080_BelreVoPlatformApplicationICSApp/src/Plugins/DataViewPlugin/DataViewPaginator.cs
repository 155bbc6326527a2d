using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    /// <summary>
    /// Paginator for pagenating data viewer of Datatable class
    /// </summary>
    internal class DataViewPaginator : DocumentPaginator
    {
        private double _height;
        private double _width;
        private Size _pageSize;
        private int _verticalPages;

        private int _horzPages;
        private Grid _grid;
        private int _sideMargin;
        private int _topMargin;

        /// <summary>
        /// Standard Constructor
        /// </summary>
        /// <param name="g"></param>
        public DataViewPaginator(Grid g)
        {
            // The size is read once, so the grid must already be measured and arranged. An
            // unarranged grid gives 0 and so no pages.
            this._height = g.ActualHeight;
            this._width = g.ActualWidth;
            this._verticalPages = 0;
            this._horzPages = 0;
            this._grid = g;
            // 48 device-independent units, at 96 per inch, is a half-inch margin.
            _sideMargin = 48;
            _topMargin = 48;
        }

        /// <summary>
        /// override for the Document Paginator Page Getter.
        /// </summary>
        /// <param name="pageNumber">page number to retrieve.</param>
        /// <returns>the next document page for printing.</returns>
        public override DocumentPage GetPage(int pageNumber)
        {
            // Pages run across, then down. With 2 horizontal pages, page 3 is row 1, column 1.
            int horzHorder = pageNumber / this._horzPages;  // get the horizontal column to layout
            int leftOrder = pageNumber % this._horzPages;

            // clip to the part of the grid we're working on
            Rect rectNowPage = new Rect(
                leftOrder * (0 - _sideMargin * 2),
                horzHorder * (0 - _topMargin * 2),
                (this._pageSize.Width - (_sideMargin*2)),
                (this._pageSize.Height - (_topMargin*2)));

            this._grid.Clip = new RectangleGeometry(rectNowPage);
            this._grid.RenderTransform = new TranslateTransform((_sideMargin + 2 * _sideMargin * (leftOrder)), (_topMargin + 2 * _topMargin * (horzHorder)));

            Size size = new Size((this._pageSize.Width - 2 * _sideMargin), (this._pageSize.Height - 2 * _topMargin));
            this._grid.Measure(size);
            this._grid.Arrange(new Rect(new Point(0, 0), size));

            // shift the listview child so it matches the clipping we've done.
            var lview = this._grid.Children[0];
            // Each page step moves the list view by one whole page width or height, so the next
            // slice lands in the clipped area.
            lview.RenderTransform = new TranslateTransform(-(_pageSize.Width * leftOrder), -(_pageSize.Height * horzHorder));
            lview.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
            lview.Arrange(new Rect(new Point(0,0), lview.DesiredSize));

            // The same grid is returned for every page, and each call replaces its clip and
            // transforms. A page must be rendered before the next GetPage call.
            return new DocumentPage(this._grid);
        }

        /// <summary>
        /// Is page count valid.
        /// </summary>
        public override bool IsPageCountValid
        {
            get
            {
                // The counts are computed eagerly when PageSize is set, so they are never pending.
                return true;
            }
        }

        /// <summary>
        /// get the number of pages available.
        /// </summary>
        public override int PageCount
        {
            get 
            {
                return this._verticalPages * this._horzPages;
            }
        }

        /// <summary>
        /// The PageSize attribute.
        /// </summary>
        public override Size PageSize
        {
            get
            {
                return _pageSize;
            }
            set
            {
                this._pageSize = value;
                // Page counts are derived here, so PageSize must be set before PageCount or
                // GetPage is used. Example: grid width 1000, page width 816, side margins 48 each
                // leave 720, and ceil(1000 / 720) gives 2 horizontal pages.
                this._verticalPages = ( int )Math.Ceiling( this._height / ( _pageSize.Height - ( 2 * _topMargin ) ) );
                this._horzPages = ( int )Math.Ceiling( this._width / ( _pageSize.Width - ( 2 * _sideMargin ) ) );
            }
        }

    

        /// <summary>
        /// Default Paginator Source.
        /// </summary>
        public override IDocumentPaginatorSource Source
        {
            get
            {
                return null;
            }
        }
    }
}
