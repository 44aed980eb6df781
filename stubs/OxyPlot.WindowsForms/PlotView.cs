// Stand-in for the outside library OxyPlot.WindowsForms, written from its callers in
// RasMapperLib. PlotView is a plain control that holds a PlotModel (built by the project's
// code with OxyPlot.Core), keeps it updated when the model asks, and shows the model's title
// with a note that plots are not drawn here: the renderer is not rebuilt.
using System.Drawing;
using System.Windows.Forms;

namespace OxyPlot.WindowsForms
{
    public class PlotView : Control, IPlotView
    {
        private const string NotDrawnNote = "(plot drawing is not available in this build)";

        private PlotModel _model;
        private IPlotController _defaultController;

        public PlotView()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            BackColor = Color.White;
            PanCursor = Cursors.Hand;
            ZoomRectangleCursor = Cursors.SizeNWSE;
            ZoomHorizontalCursor = Cursors.SizeWE;
            ZoomVerticalCursor = Cursors.SizeNS;
        }

        /// <summary>The model shown by this view; a model can belong to one view at a time.</summary>
        public PlotModel Model
        {
            get => _model;
            set
            {
                if (ReferenceEquals(_model, value))
                    return;
                if (_model != null)
                    ((IPlotModel)_model).AttachPlotView(null);
                _model = value;
                if (_model != null)
                    ((IPlotModel)_model).AttachPlotView(this);
                InvalidatePlot(true);
            }
        }

        public IPlotController Controller { get; set; }

        public Cursor PanCursor { get; set; }
        public Cursor ZoomRectangleCursor { get; set; }
        public Cursor ZoomHorizontalCursor { get; set; }
        public Cursor ZoomVerticalCursor { get; set; }

        public PlotModel ActualModel => _model;

        Model IView.ActualModel => _model;

        public IController ActualController => Controller ?? (_defaultController ?? (_defaultController = new PlotController()));

        public OxyRect ClientArea => new OxyRect(ClientRectangle.Left, ClientRectangle.Top, ClientRectangle.Width, ClientRectangle.Height);

        /// <summary>Brings the model's axes and series up to date (with its data when updateData) and repaints.</summary>
        public void InvalidatePlot(bool updateData)
        {
            PlotModel model = _model;
            if (model != null)
            {
                lock (model.SyncRoot)
                {
                    ((IPlotModel)model).Update(updateData);
                }
            }
            Invalidate();
        }

        public void SetCursorType(CursorType cursorType)
        {
            switch (cursorType)
            {
                case CursorType.Pan: Cursor = PanCursor; break;
                case CursorType.ZoomRectangle: Cursor = ZoomRectangleCursor; break;
                case CursorType.ZoomHorizontal: Cursor = ZoomHorizontalCursor; break;
                case CursorType.ZoomVertical: Cursor = ZoomVerticalCursor; break;
                default: Cursor = Cursors.Arrow; break;
            }
        }

        public void SetClipboardText(string text)
        {
            Clipboard.SetText(text);
        }

        // Trackers and zoom rectangles are drawn over a rendered plot, which this view has not.
        public void ShowTracker(TrackerHitResult trackerHitResult)
        {
        }

        public void HideTracker()
        {
        }

        public void ShowZoomRectangle(OxyRect rectangle)
        {
        }

        public void HideZoomRectangle()
        {
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            string text = string.IsNullOrEmpty(_model?.Title) ? NotDrawnNote : _model.Title + "\n" + NotDrawnNote;
            TextRenderer.DrawText(e.Graphics, text, Font, ClientRectangle, ForeColor,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.WordBreak);
        }
    }
}
