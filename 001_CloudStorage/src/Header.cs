/*
 * A QueryParam subtype with no members of its own; both values go to the base constructor.
 */
using System.ComponentModel.Design;

namespace CloudStorage
{
  internal sealed class Header : QueryParam
  {
    public Header()
    {
    }

    public Header(string c, string d)
      : base(c, d)
    {
    }
  }
}
