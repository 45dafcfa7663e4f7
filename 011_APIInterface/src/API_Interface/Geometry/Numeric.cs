/*
 * Collects numeric constants and small stateless helpers for clamping, range checks, angle
 * limiting, tolerant comparison and three-way min/max, with double, float and, where given, int
 * overloads. None of the methods keep state, and several are built from others: the RangeClamp and
 * SignedClamp overloads all go through Clamp. The angle clamps wrap the input around the middle of
 * the allowed arc before limiting it, so the clamp takes the shorter way around.
 */
using System;

namespace API_Interface.Geometry
{
    /// <summary>
    /// Numeric Handling Functions
    /// </summary>
    public static class Numeric
    {
        /// <summary>Degrees to Radians Scaling-Factor</summary>
        public const double DegreesToRadians = 0.01745329251994329576923690768489;

        /// <summary>Radians to Degrees Scaling-Factor</summary>
        public const double Radians2Degrees = 57.2957795130823208767981548141052;

        /// <summary>Two times PI [rad]</summary>
        public const double TwoPI = 6.28318530717958647692528676655901;

        /// <summary>Four times PI [rad]</summary>
        public const double FourPI = 12.566370614359172953850573533118;

        /// <summary>Half times PI [rad]</summary>
        public const double HalfPI = 1.57079632679489661923132169163975;

        /// <summary>Zero-Tolerance</summary>
        public const double ZeroTolerance = 1.0E-08;

        /// <summary>Epsilon (~2.2E-16)</summary>
        public const double Epsilon = 2.2204460492503131E-16;

        /// <summary>Square Root of 2.0</summary>
        public const double SqrtOfTwo = 1.4142135623730950488016887242097;

        /// <summary>Inverse Square Root of Two</summary>
        public const double SqrtTwoInverse = 0.707106781186547461715008466853761;

        /// <summary>Square Root of Three</summary>
        public const double SqrtThree = 1.73205080756887719317660412643758;

        /// <summary>Degrees to Radians Scaling-Factor</summary>
        public const float DegreesToRadiansf = 0.0174532924f;

        /// <summary>Radians to Degrees Scaling-Factor</summary>
        public const float Radians2Degreesf = 57.29578f;

        /// <summary>PI [rad] (i.e. 180 [deg])</summary>
        public const float PIf = 3.14159274f;

        /// <summary>Two times PI [rad]</summary>
        public const float TwoPIf = 6.28318548f;

        /// <summary>Half of PI [rad]</summary>
        public const float HalfPIf = 1.57079637f;

        /// <summary>Square Root of 2.0</summary>
        public const float SqrtTwof = 1.41421354f;

        /// <summary>Zero-Tolerance</summary>
        public const float ZeroTolerancef = 1E-06f;

        /// <summary>Epsilon (~1.19e-07)</summary>
        public const float Epsilonf = 1.19209290E-07f;

        /// <summary>
        /// False for NaN and for either infinity, true for every other value.
        /// </summary>
        public static bool IsFinite(double _value)
        {
            return !double.IsInfinity(_value) && !double.IsNaN(_value);
        }

        public static bool IsFinite(float _value)
        {
            return !float.IsInfinity(_value) && !float.IsNaN(_value);
        }

        public static bool EpsilonEqual(double a, double b, double epsilon = Epsilon)
        {
            double diff = Math.Abs(a - b);

            // Checked before the tolerance test so that equal infinities, whose difference is NaN,
            // and NaN against NaN, which double.Equals treats as equal, still count as equal.
            if (a.Equals(b))
            {
                return true;
            }

            return (diff <= epsilon);
        }

        public static bool EpsilonEqual(float a, float b, float epsilon = Epsilonf)
        {
            // The subtraction is done in float and only then widened to double, so the tolerance
            // applies to the float difference.
            double diff = Math.Abs(a - b);

            if (a.Equals(b))
            {
                return true;
            }

            return (diff <= epsilon);
        }

        /// <summary>
        /// When low &gt; high both tests can fire and low wins; for example _value = 4, low = 5,
        /// high = 3 gives 5.
        /// </summary>
        public static float Clamp(float _value, float low, float high)
        {
            float t = (_value > high) ? high : _value;
            return (_value < low) ? low : t;
        }

        public static double Clamp(double _value, double low, double high)
        {
            double t = (_value > high) ? high : _value;
            return (_value < low) ? low : t;
        }

        public static int Clamp(int _value, int low, int high)
        {
            int t = (_value > high) ? high : _value;
            return (_value < low) ? low : t;
        }

        /// <summary>
        /// N must be positive: with N &lt;= 0 a negative value never leaves the loop, and a zero N
        /// makes the modulo throw. Example: -7 with N = 3 goes to -4, -1, 2, and the result is 2.
        /// </summary>
        public static int ModuloClamp(int _value, int N)
        {
            while (_value < 0)
                _value += N;

            return _value % N;
        }

        /// <summary>
        /// Clamps to a symmetric band whose half-width is the magnitude of _MinMaxValue, so the
        /// sign of that argument does not matter.
        /// </summary>
        public static float RangeClamp(float _value, float _MinMaxValue)
        {
            return Clamp(_value, -Math.Abs(_MinMaxValue), Math.Abs(_MinMaxValue));
        }

        public static double RangeClamp(double _value, double _MinMaxValue)
        {
            return Clamp(_value, -Math.Abs(_MinMaxValue), Math.Abs(_MinMaxValue));
        }

        /// <summary>
        /// Limits the magnitude and then restores the sign: -7 with max 5 gives -5. Zero stays zero
        /// because Math.Sign(0) is 0.
        /// </summary>
        public static float SignedClamp(float _value, float _MaxValue)
        {
            return Clamp(Math.Abs(_value), 0, _MaxValue) * Math.Sign(_value);
        }

        public static double SignedClamp(double _value, double _MaxValue)
        {
            return Clamp(Math.Abs(_value), 0, _MaxValue) * Math.Sign(_value);
        }

        /// <summary>
        /// The magnitude is held within [_MinValue, _MaxValue], but zero still returns 0 even when
        /// _MinValue is above zero.
        /// </summary>
        public static float SignedClamp(float _value, float _MinValue, float _MaxValue)
        {
            return Clamp(Math.Abs(_value), _MinValue, _MaxValue) * Math.Sign(_value);
        }

        public static double SignedClamp(double _value, double _MinValue, double _MaxValue)
        {
            return Clamp(Math.Abs(_value), _MinValue, _MaxValue) * Math.Sign(_value);
        }

        public static bool InRange(float _value, float _MinValue, float _MaxValue)
        {
            // Both bounds are inclusive; NaN fails both comparisons and returns false.
            return (_value >= _MinValue) && (_value <= _MaxValue);
        }

        public static bool InRange(double _value, double _MinValue, double _MaxValue)
        {
            return (_value >= _MinValue) && (_value <= _MaxValue);
        }

        public static bool InRange(int _value, int _MinValue, int _MaxValue)
        {
            return (_value >= _MinValue) && (_value <= _MaxValue);
        }

        /// <summary>
        /// Limits an angle to the arc from _MinValue to _MaxValue. It centres the angle on the
        /// arc's midpoint, wraps it once into [-180, 180], and clamps it to the half-width.
        /// Example: min -30 and max 90 give a midpoint of 30 and a half-width of 60; theta 350
        /// becomes 320, wraps to -40 and returns -10, while theta 200 becomes 170, clamps to 60 and
        /// returns 90.
        /// </summary>
        public static double ClampAngleDeg(double _theta, double _MinValue, double _MaxValue)
        {
            double _midPoint = 0.5 * (_MinValue + _MaxValue);
            double _radius = _MaxValue - _midPoint;

            // C# % keeps the dividend's sign, so theta now lies in (-360, 360) and a single wrap
            // step follows.
            _theta %= 360;
            _theta -= _midPoint;

            if (_theta < -180.0)
                _theta += 360.0;
            else if (_theta > 180.0)
                _theta -= 360.0;

            if (_theta < -_radius)
                _theta = -_radius;
            else if (_theta > _radius)
                _theta = _radius;

            return _theta + _midPoint;
        }

        /// <summary>
        /// Same steps as ClampAngleDeg, in radians with TwoPI and PI in place of 360 and 180.
        /// </summary>
        public static double ClampAngleRad(double _theta, double _MinValue, double _MaxValue)
        {
            double _midPoint = 0.5 * (_MinValue + _MaxValue);
            double _radius = _MaxValue - _midPoint;

            _theta %= TwoPI;
            _theta -= _midPoint;

            if (_theta < -Math.PI)
                _theta += TwoPI;
            else if (_theta > Math.PI)
                _theta -= TwoPI;

            if (_theta < -_radius)
                _theta = -_radius;
            else if (_theta > _radius)
                _theta = _radius;

            return _theta + _midPoint;
        }

        /// <summary>
        /// Finds both extremes with at most three comparisons. Each branch already knows which of a
        /// and b is smaller, so only the remaining pair has to be compared.
        /// </summary>
        public static void MinMax(double _valuea, double _valueb, double _valuec, out double _outmin, out double _outmax)
        {
            if (_valuea < _valueb)
            {
                if (_valuea < _valuec)
                {
                    _outmin = _valuea;
                    _outmax = Math.Max(_valueb, _valuec);
                }
                else
                {
                    _outmin = _valuec;
                    _outmax = _valueb;
                }
            }
            else
            {
                if (_valuea > _valuec)
                {
                    _outmax = _valuea;
                    _outmin = Math.Min(_valueb, _valuec);
                }
                else
                {
                    _outmin = _valueb;
                    _outmax = _valuec;
                }
            }
        }

        /// <summary>
        /// Math.Min returns NaN if any double argument is NaN, so a single NaN makes the result
        /// NaN; the same holds for Max.
        /// </summary>
        public static double Min(double _valuea, double _valueb, double _valuec)
        {
            return Math.Min(_valuea, Math.Min(_valueb, _valuec));
        }

        public static float Min(float _valuea, float _valueb, float _valuec)
        {
            return Math.Min(_valuea, Math.Min(_valueb, _valuec));
        }

        public static int Min(int _valuea, int _valueb, int _valuec)
        {
            return Math.Min(_valuea, Math.Min(_valueb, _valuec));
        }

        public static double Max(double _valuea, double _valueb, double _valuec)
        {
            return Math.Max(_valuea, Math.Max(_valueb, _valuec));
        }

        public static float Max(float _valuea, float _valueb, float _valuec)
        {
            return Math.Max(_valuea, Math.Max(_valueb, _valuec));
        }

        public static int Max(int _valuea, int _valueb, int _valuec)
        {
            return Math.Max(_valuea, Math.Max(_valueb, _valuec));
        }
    }
}
