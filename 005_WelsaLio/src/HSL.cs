/*
 * Stores a color's hue, saturation and lightness, each setter clamping its value into 0 to 1; a
 * default instance bypasses the setters and holds zeros.
 */
namespace WelsaLio;

public struct HSL {
    private double hue;
    private double saturation;
    private double lightness;
    public double H {
        get => hue;
        set {
            hue = value;
            // Clamped, not wrapped: 1.25 becomes 1 and -0.1 becomes 0, while NaN fails both tests
            // and is stored as is.
            if (hue > 1) {
                hue = 1;
            } else if (hue < 0) {
                hue = 0;
            }
        }
    }

    public double S {
        get => saturation;
        set {
            saturation = value;
            if (saturation > 1) {
                saturation = 1;
            } else if (saturation < 0) {
                saturation = 0;
            }
        }
    }

    public double L {
        get => lightness;
        set {
            lightness = value;
            if (lightness > 1) {
                lightness = 1;
            } else if (lightness < 0) {
                lightness = 0;
            }
        }
    }
}
