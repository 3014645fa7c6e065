/*
 * A sealed ItemSink whose Clone returns a shallow MemberwiseClone, so reference fields stay shared
 * with the original.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed class ItemSinkRecord : ItemSink {
		public override Object Clone() {
			return this.MemberwiseClone();
		}
	}
}
