using System;
using System.Collections;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>Waits and signals on a lock object, hashtable access and socket end points (async family).</summary>
	internal static class CollectionUtil {
		/// <summary>Waits on obj until signalled or ms pass; the task is already complete when it returns.</summary>
		public static Task WaitAsync(object obj, int ms) { Wait(obj, ms); return Task.FromResult(0); }
		public static void Wait(object obj, int ms) { lock (obj) Monitor.Wait(obj, ms); }
		/// <summary>Wakes every waiter on obj (or sets it when it is a wait handle).</summary>
		public static void Signal(object obj) {
			if (obj is EventWaitHandle handle) { handle.Set(); return; }
			lock (obj) Monitor.PulseAll(obj);
		}
		public static void Notify(object obj) { Signal(obj); }
		/// <summary>The synchronization context of the calling thread (null on a pool thread).</summary>
		public static object CurrentContext() { return SynchronizationContext.Current; }
		public static object GetCurrent() { return CurrentContext(); }
		public static object Lookup(Hashtable table, object key) { return table[key]; }
		public static void Store(Hashtable table, object key, object value) { table[key] = value; }
		public static void Put(Hashtable table, string key, string value) { table[key] = value; }
		/// <summary>The items of a collection; of a dictionary, its keys.</summary>
		public static IEnumerator KeysOrItems(IEnumerable items) { IDictionary map = items as IDictionary; return map != null ? map.Keys.GetEnumerator() : items.GetEnumerator(); }
		public static string GetAddress(Socket socket) { return ((IPEndPoint)socket.LocalEndPoint).Address.ToString(); }
		public static int GetPort(Socket socket) { return ((IPEndPoint)socket.LocalEndPoint).Port; }
		public static string GetHostName() { return Dns.GetHostName(); }
		/// <summary>A text reader over a stream in a charset.</summary>
		public static System.IO.TextReader OpenReader(System.IO.Stream stream, string charset) { return new System.IO.StreamReader(stream, ByteEncoder.Get(charset)); }
	}

	/// <summary>The sync family's counterpart of CollectionUtil.</summary>
	internal static class ObjectHelper {
		public static void Wait(object obj, int ms) { CollectionUtil.Wait(obj, ms); }
		public static void PulseAll(object obj) { CollectionUtil.Signal(obj); }
		public static object Lookup(Hashtable table, object key) { return table[key]; }
		public static void Store(Hashtable table, object key, object value) { table[key] = value; }
	}

	/// <summary>Runs a task to its end from synchronous code.</summary>
	internal static class AsyncHelper {
		public static void RunSync(Task task) { task.GetAwaiter().GetResult(); }
		public static T RunSync<T>(Task<T> task) { return task.GetAwaiter().GetResult(); }
		public static void p<T>(Task<T> task) { task.GetAwaiter().GetResult(); }
	}

	internal static class MonotonicClock {
		/// <summary>The current time in milliseconds since 1970 (UTC).</summary>
		public static long NowMilliseconds() { return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(); }
		public static void BlockCopy(byte[] src, int srcOffset, byte[] dst, int dstOffset, int count) { Buffer.BlockCopy(src, srcOffset, dst, dstOffset, count); }
	}
}
