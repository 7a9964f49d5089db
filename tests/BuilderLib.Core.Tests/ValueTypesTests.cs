using BuilderLib.Core.Extensions;
using Xunit;

namespace BuilderLib.Core.Tests
{
    public class ValueTypesTests
    {
        // The config flags (e.g. useSSL) are read with these rules: yes/true/t in any case and exactly "1".
        [Theory]
        [InlineData("YES", true)]
        [InlineData("True", true)]
        [InlineData("T", true)]
        [InlineData("1", true)]
        [InlineData(" 1", false)]
        [InlineData("no", false)]
        [InlineData("", false)]
        public void FlagText_IsReadTheSameWayAsBoolBitAndYesNo(string text, bool expected)
        {
            Assert.Equal(expected, text.ToBool());
            Assert.Equal(expected ? 1 : 0, text.ToBit());
            Assert.Equal(expected ? "Yes" : "No", text.ToYesNo());
            Assert.Equal(expected ? "Yes" : "No", expected.ToYesNo());
        }
    }
}
