/*
 * Holds eight flags and two text values with paired getters and setters. The constructor runs
 * Reset to set the defaults.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed partial class PermissionOptionsData : System.ICloneable {
		public PermissionOptionsData() {
			this.Reset();
		}
		/// <summary>
		/// flag2 and flag5 default to true and the other six to false, matching the field
		/// initializers. Any change to a default has to be made in both places to keep new and
		/// reset objects alike.
		/// </summary>
		public void Reset() {
			flag1=false;
			this.flag2=true;
			flag3=false;
			this.flag4=false;
			this.flag5=true;
			flag6=false;
			this.flag7=false;
			this.flag8=false;
			// The buffers are cleared in place rather than replaced, which also clears them in any
			// earlier clone.
			text1.Clear();
			text2.Clear();
		}
		public bool GetFlag1() {
			return this.flag1;
		}
		public void SetFlag1(bool value) {
			this.flag1 = value;
		}
		public bool GetFlag2() {
			return this.flag2;
		}
		public void SetFlag2(bool value) {
			this.flag2=value;
		}
		public bool GetFlag3() {
			return this.flag3;
		}
		public void SetFlag3(bool value) {
			flag3=value;
		}
		public bool GetFlag4() {
			return this.flag4;
		}
		public void SetFlag4(bool value) {
			this.flag4=value;
		}
		public bool GetFlag5() {
			return this.flag5;
		}
		public void SetFlag5(bool value) {
			flag5=value;
		}
		public bool GetFlag6() {
			return flag6;
		}
		public void SetFlag6(bool value) {
			flag6=value;
		}
		public bool GetFlag7() {
			return this.flag7;
		}
		public void SetFlag7(bool value) {
			this.flag7=value;
		}
		public bool GetFlag8() {
			return this.flag8;
		}
		public void SetFlag8(bool value) {
			this.flag8=value;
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
		/// <summary>
		/// The flags are copied by value, while the two TextBuffer2 objects stay shared between the
		/// clone and the original.
		/// </summary>
		public Object Clone() {
			return this.MemberwiseClone();
		}
		private bool flag1=false;
		private bool flag2=true;
		private bool flag3=false;
		private bool flag4=false;
		private bool flag5=true;
		private bool flag6=false;
		private bool flag7=false;
		private bool flag8=false;
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
	}
}
