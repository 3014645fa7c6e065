/*
 * Holds an offset plus input and output byte arrays, with no logic.
 */
namespace CloudStorage
{
	internal sealed class ChunkBuffers
	{
		public int Offset;
		public byte[] InputBuffer;
		public byte[] OutputBuffer;
		
		public ChunkBuffers() 
		{
		}
	}
}
