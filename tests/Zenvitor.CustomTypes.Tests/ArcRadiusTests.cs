using System;
using System.ComponentModel;
using Xunit;
using Zenvitor.CustomTypes;

namespace Zenvitor.CustomTypes.Tests
{
    public class ArcRadiusTests
    {
        [Fact]
        public void DesignerTextGivesCornersInConstructorOrder()
        {
            // The controls declare their default as [DefaultValue(typeof(ArcRadiusF), "0,0,0,0")].
            Assert.Equal(ArcRadiusF.Empty, new DefaultValueAttribute(typeof(ArcRadiusF), "0,0,0,0").Value);

            TypeConverter converter = TypeDescriptor.GetConverter(typeof(ArcRadiusF));
            var left = (ArcRadiusF)converter.ConvertFromInvariantString("6,0,6,0");
            Assert.Equal(new ArcRadiusF(6F, 0F, 6F, 0F), left);
            Assert.Equal(6F, left.LeftBottom);
            Assert.Equal(0F, left.RightBottom);
            Assert.Equal(new ArcRadiusF(3F), converter.ConvertFromInvariantString("3"));
            Assert.Equal("6, 0, 6, 0", converter.ConvertToInvariantString(left));
            Assert.Throws<ArgumentException>(() => converter.ConvertFromInvariantString("1,2,3"));
        }

        [Fact]
        public void WholePixelRadiusConvertsAndOnlyZeroIsEmpty()
        {
            ArcRadiusF radius = new ArcRadius(6);
            Assert.Equal(new ArcRadiusF(6F), radius);
            Assert.False(radius.IsEmpty);
            Assert.False(new ArcRadiusF(0F, 0F, 0F, 0.5F).IsEmpty);
            Assert.True(((ArcRadiusF)ArcRadius.Empty).IsEmpty);
        }
    }
}
