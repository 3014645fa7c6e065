/*
 * Holds six text values behind paired getters and setters, each in its own TextBuffer2. Reset
 * clears all six, and the constructor also runs it.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed partial class ContactFieldSink : System.ICloneable {
		public ContactFieldSink() {
			this.Reset();
		}
		/// <summary>
		/// The buffers are cleared in place rather than replaced, so any copy made earlier by Clone
		/// is cleared as well.
		/// </summary>
		public void Reset() {
			text1.Clear();
			text2.Clear();
			this.text3.Clear();
			this.text4.Clear();
			text5.Clear();
			text6.Clear();
		}
		public string GetText1() {
			return this.text1.GetText();
		}
		public void SetText1(string value) {
			this.text1.Set(value);
		}
		public string GetText2() {
			return this.text2.GetText();
		}
		public void SetText2(string value) {
			this.text2.Set(value);
		}
		public string GetText3() {
			return this.text3.GetText();
		}
		public void SetText3(string value) {
			this.text3.Set(value);
		}
		public string GetText4() {
			return this.text4.GetText();
		}
		public void SetText4(string value) {
			this.text4.Set(value);
		}
		public string GetText5() {
			return this.text5.GetText();
		}
		public void SetText5(string value) {
			this.text5.Set(value);
		}
		public string GetText6() {
			return this.text6.GetText();
		}
		public void SetText6(string value) {
			this.text6.Set(value);
		}
		/// <summary>
		/// MemberwiseClone copies only references, so the clone shares the six TextBuffer2 objects
		/// with the original. A Set or Reset on either one changes what both return.
		/// </summary>
		public Object Clone() {
			return this.MemberwiseClone();
		}
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
		private TextBuffer2 text3=new TextBuffer2();
		private TextBuffer2 text4=new TextBuffer2();
		private TextBuffer2 text5=new TextBuffer2();
		private TextBuffer2 text6=new TextBuffer2();
	}
}
