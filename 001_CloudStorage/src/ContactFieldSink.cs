#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Holds six text buffers with paired getters and setters. Clone is shallow and shares the
	/// buffers.
	/// </summary>
	[ComVisible(false)]
	internal sealed partial class ContactFieldSink : System.ICloneable {
		public ContactFieldSink() {
			// Reset clears all six buffers, so a new sink starts the same as a reset one.
			this.Reset();
		}
		public void Reset() {
			text1.D();
			text2.D();
			this.text3.D();
			this.text4.D();
			text5.D();
			text6.D();
		}
		public string GetText1() {
			return this.text1.K();
		}
		public void SetText1(string value) {
			this.text1.S(value);
		}
		public string GetText2() {
			return this.text2.K();
		}
		public void SetText2(string value) {
			this.text2.S(value);
		}
		public string GetText3() {
			return this.text3.K();
		}
		public void SetText3(string value) {
			this.text3.S(value);
		}
		public string GetText4() {
			return this.text4.K();
		}
		public void SetText4(string value) {
			this.text4.S(value);
		}
		public string GetText5() {
			return this.text5.K();
		}
		public void SetText5(string value) {
			this.text5.S(value);
		}
		public string GetText6() {
			return this.text6.K();
		}
		public void SetText6(string value) {
			this.text6.S(value);
		}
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
