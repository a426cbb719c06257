/*
 * Holds a set of lens calibration coefficients as settable properties and converts them implicitly
 * into the image SDK's GeometricCorrection. The conversion copies the values field by field,
 * mapping FocalLength to c and PixelSize to h.
 */
using P1.ImageSdk;

namespace InSight.Calibrations;

public class GeometricCalibration
{
    public string SerialNumber { get; set; } = "";
    public double PixelSize { get; set; }
    public double FocalLength { get; set; }
    public double XP { get; set; }
    public double YP { get; set; }
    public double K1 { get; set; }
    public double K2 { get; set; }
    public double K3 { get; set; }
    public double P1 { get; set; }
    public double P2 { get; set; }
    public double B1 { get; set; }
    public double B2 { get; set; }

    public int Orientation { get; set; }


    /// <summary>
    /// Because the conversion is implicit, a GeometricCalibration can be passed wherever a
    /// GeometricCorrection is expected. SerialNumber is not carried over.
    /// </summary>
    public static implicit operator GeometricCorrection(GeometricCalibration g)
    {
        var p = new GeometricCorrection
        {
            xp = g.XP,
            yp = g.YP,
            k1 = g.K1,
            k2 = g.K2,
            k3 = g.K3,
            p1 = g.P1,
            p2 = g.P2,
            b1 = g.B1,
            b2 = g.B2,
            c = g.FocalLength,
            h = g.PixelSize,
            orientation = g.Orientation
        };
        return p;
    }
}
