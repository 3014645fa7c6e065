/*
 * Holds codec settings, offsets, byte counters and ranges as public fields, copied through Clone.
 */
namespace CloudStorage{
internal sealed class CodecState:CloneableBase
{

	/// <summary>
	/// MemberwiseClone copies shallowly, so the clone shares both byte arrays and ObjectList
	/// instances with the original.
	/// </summary>
	public override object Clone()
    {
        return this.MemberwiseClone();
    }
	
    public string Name = "";
	public string Extension = "";
	public int Level = 0;
	public byte[] Header = Constants.EmptyBytes;
	public long StartOffset = 0;
	public long EndOffset = 0;
	public long BytesRead = 0;
	public long BytesWritten = 0;
	public ObjectList FirstRange = new ObjectList();
	public ObjectList SecondRange = new ObjectList();
	public bool IsFinished = false;
	public int Mode = 0;
	public byte[] Trailer = Constants.EmptyBytes;
	public byte[] Footer = Constants.EmptyBytes;
	
	public CodecState()
    {
    }
	}
}
