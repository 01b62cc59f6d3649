// ReSharper disable once CheckNamespace
namespace WelsaLio
{

    /// <summary>
    /// 表示一个HSL颜色:
    /// H(Hue)：指色环上的位置(google“色环”)，它用于标识所处的颜色范围(红橙黄绿青蓝紫等)。它的定义是在0-1之间(0-360)。
    /// S(Saturation)：表示颜色的纯度，纯度越高颜色越纯，纯度越低显示越接近灰。它的定义是在0-1之间(0~100%)。低纯度一般又称“高级灰”。
    /// L(Lightness)：表示亮度， 亮度越低显示越接近黑色，亮度越高越接近白。它的定义是在0-1之间。
    /// </summary>
    public struct HSL
    {
        /// <summary>
        /// Fields are range-limited only through the properties below; default(HSL) leaves all
        /// three at 0, which is already in range.
        /// </summary>
        private double _h;
        private double _s;
        private double _l;
        /// <summary>
        /// The setter clamps instead of wrapping around, so 1.2 is stored as 1, not 0.2. NaN fails
        /// both comparisons and is stored as is.
        /// </summary>
        public double H { get => _h;set { _h = value; if (_h > 1) { _h = 1; } else if (_h < 0) { _h = 0; } } }
        /// <summary>
        /// Uses the same clamp as H, so -0.3 becomes 0.
        /// </summary>
        public double S { get => _s;set { _s = value; if (_s > 1) { _s = 1; } else if (_s < 0) { _s = 0; } } }
        public double L { get => _l; set { _l = value; if (_l > 1) { _l = 1; } else if (_l < 0) { _l = 0; } } }
    }

}
