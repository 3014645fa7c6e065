/*
 * Holds four text values with paired getters and setters, and a Reset that clears all four.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed class TextRecord : System.ICloneable
	{
		public TextRecord() {
		}
		/// <summary>
		/// Only the first three values are set here. text4 keeps its newly created buffer until
		/// SetText4 is called.
		/// </summary>
		public TextRecord(string first,string second,string third) {
			this.text1.Set(first);
			this.text2.Set(second);
			this.text3.Set(third);
		}
		public void Reset() {
			this.text1.Clear();
			this.text2.Clear();
			this.text3.Clear();
			this.text4.Clear();
		}
		public string GetText1() {
			return this.text1.GetText();
		}
		public string GetText2() {
			return this.text2.GetText();
		}
		public string GetText3() {
			return this.text3.GetText();
		}
		public string GetText4() {
			return this.text4.GetText();
		}
		public void SetText1(string value) {
			this.text1.Set(value);
		}
		public void SetText2(string value) {
			this.text2.Set(value);
		}
		public void SetText3(string value) {
			this.text3.Set(value);
		}
		public void SetText4(string value) {
			this.text4.Set(value);
		}
		/// <summary>
		/// The clone shares all four TextBuffer2 objects with the original, so a Set on one is seen
		/// on the other.
		/// </summary>
		public Object Clone() {
			return this.MemberwiseClone();
		}
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
		private TextBuffer2 text3=new TextBuffer2();
		private TextBuffer2 text4=new TextBuffer2();
	}
}
