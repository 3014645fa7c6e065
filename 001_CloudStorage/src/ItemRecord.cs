/*
 * Holds five text values and an integer. The integer uses -1 as the unset value, set both by the
 * parameterless constructor and by Reset.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed class ItemRecord : System.ICloneable
	{
		public ItemRecord() {
			this.number=-1;
		}
		/// <summary>
		/// text3 is not set here and stays as its buffer was created, while number takes
		/// numberValue exactly as given.
		/// </summary>
		public ItemRecord(string first,string second,int numberValue,string fourth,string fifth) {
			this.text1.Set(first); 
			this.text2.Set(second); 
			this.number=numberValue; 
			this.text4.Set(fourth); 
			this.text5.Set(fifth);
		}
		public void Reset() {
			this.text1.Clear(); 
			this.text2.Clear(); 
			this.text3.Clear(); 
			this.number=-1; 
			this.text4.Clear();
			this.text5.Clear();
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
		public int GetNumber() {
			return this.number;
		}
		public string GetText4() {
			return this.text4.GetText();
		}
		public string GetText5() {
			return this.text5.GetText();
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
		public void SetNumber(int value) {
			this.number=value;
		}
		public void SetText4(string value) {
			this.text4.Set(value);
		}
		public void SetText5(string value) {
			this.text5.Set(value);
		}
		/// <summary>
		/// The copy shares its five TextBuffer2 objects with the original, while number is copied
		/// by value and changes independently.
		/// </summary>
		public Object Clone() {
			return this.MemberwiseClone();
		}
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
		private TextBuffer2 text3=new TextBuffer2();
		/// <summary>
		/// Has no initializer, but both constructors and Reset assign it.
		/// </summary>
		private int number;
		private TextBuffer2 text4=new TextBuffer2();
		private TextBuffer2 text5=new TextBuffer2();
	} 
}
