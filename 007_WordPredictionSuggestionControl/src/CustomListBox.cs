using System.Windows.Forms;

namespace WordPredictionSuggestionControl
{
	/// <summary>
	/// A ListBox that raises Scroll whenever its top visible item changes, whatever scrolled it
	/// (scroll bar, wheel or keyboard).
	/// </summary>
	public class CustomListBox : ListBox
	{
		private int _lastTopIndex;

		public event ScrollEventHandler Scroll;

		protected override void WndProc(ref Message m)
		{
			base.WndProc(ref m);

			var topIndex = TopIndex;
			if (topIndex == _lastTopIndex)
				return;

			var type = topIndex > _lastTopIndex ? ScrollEventType.SmallIncrement : ScrollEventType.SmallDecrement;
			var args = new ScrollEventArgs(type, _lastTopIndex, topIndex, ScrollOrientation.VerticalScroll);
			_lastTopIndex = topIndex;
			Scroll?.Invoke(this, args);
		}
	}
}
