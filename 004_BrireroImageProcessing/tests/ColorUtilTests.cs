using System;
using Brirero.ImageProcessing;
using Xunit;

public class ColorUtilTests
{
    [Fact]
    public void WhiteIsLightness100()
    {
        double[] lab = new double[3];
        ColorUtil.GammasRGBToCIELab(new int[] { 255, 255, 255 }, lab);
        Assert.Equal(100, lab[0], 3);
    }
}
