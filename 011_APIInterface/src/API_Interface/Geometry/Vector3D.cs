using System;
using System.Globalization;
using System.Xml.Serialization;


namespace API_Interface.Geometry
{

    /// <summary>
    /// Summary description for ThreeDimensionalVector.
    /// </summary>
    [Serializable]
    public struct Vector3D : IComparable, IComparable<Vector3D>, IEquatable<Vector3D>, IFormattable
    {

        #region Fields

        private double x;
        internal double y;
        internal double z;

        private const string DoublePatternPointProvider = (@"[+-]?\d*(?:[.]\d+)?(?:[eE][+-]?\d+)?");
        private const string DoublePatternCommaProvider = (@"[+-]?\d*(?:[,]\d+)?(?:[eE][+-]?\d+)?");
        private const string SeparatorPatternPointProvider = (" ?[,;]?( |\u00A0)?");
        private const string SeparatorPatternCommaProvider = " ?[;]?( |\u00A0)?";

        #endregion

        #region Static Properties

        /// <summary>
        ///     A Vector3D representing the smallest possible value. V3MinValue is immutable.
        /// </summary>
        public static readonly Vector3D V3MinValue = new Vector3D(double.MinValue, double.MinValue, double.MinValue);

        /// <summary>
        ///  A Vector3D representing the largest possible value.
        /// </summary>
        public static readonly Vector3D V3MaxValue = new Vector3D(double.MaxValue, double.MaxValue, double.MaxValue);

        /// <summary>
        /// Represents the smallest positive Vector3D whose value is nearly zero.
        /// </summary>
        public static readonly Vector3D V3Epsilon = new Vector3D(double.Epsilon, double.Epsilon, double.Epsilon);

        /// <summary>
        ///     A Vector3D representing a Zero Vector3D.
        /// </summary>
        public static readonly Vector3D Zero = new Vector3D(0, 0, 0);

        /// <summary>
        ///     A Vector3D representing Not A Number
        /// </summary>
        public static readonly Vector3D NaN = new Vector3D(double.NaN, double.NaN, double.NaN);

        /// <summary>
        ///     A Vector3D representing an Origin Vector3D
        /// </summary>
        public static readonly Vector3D Origin = new Vector3D(0, 0, 0);

        /// <summary>
        ///     A Vector3D representing a unit X Axis Vector3D.
        /// </summary>
        public static readonly Vector3D XAxis = new Vector3D(1, 0, 0);

        /// <summary>
        ///     A Vector3D representing a unit Y Axis Vector3D.
        /// </summary>
        public static readonly Vector3D YAxis = new Vector3D(0, 1, 0);

        /// <summary>
        ///     A Vector3D representing a unit Z Axis Vector3D.
        /// </summary>
        public static readonly Vector3D ZAxis = new Vector3D(0, 0, 1);

        #endregion

        #region General Properties

        /// <summary>
        ///     Gets or sets the value of the X component of the <see cref="Vector3D" />
        /// </summary>
        public double X { get => x; set => x = value; }

        /// <summary>
        ///     Gets or sets the value of the Y component of the <see cref="Vector3D" />
        /// </summary>
        public double Y
        {
            get => y;
            set => y = value;
        }

        /// <summary>
        ///     Gets or sets the value of the Z component of the <see cref="Vector3D" />
        /// </summary>
        public double Z
        {
            get => z;
            set => z = value;
        }

        /// <summary>
        /// Magnitude or Length of the <see cref="Vector3D" />
        /// </summary>
        public double Magnitude => Math.Sqrt(this.SummateComponentsSquared());
        /// <summary>
        ///     The length of the <see cref="Vector3D" />
        ///     This property is identical to the Magnitude property
        /// </summary>
        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);

        /// <summary>
        ///     Returns the array of the 3 components of the <see cref="Vector3D" /> struct
        /// </summary>
        [XmlIgnore]
        public double[] Array => new double[] { x, y, z };

        /// <summary>
        ///     Gets the value of the
        ///     <see cref="Vector3D">Vector</see>
        ///     at the specified index.  In C#, this property is exposed via an indexer.
        /// </summary>
        /// <returns>
        ///     Type: System.Double Value of vector or throws an ArgumentException If the
        ///     index is not 0,1 or 2.
        /// </returns>
        public double this[int index] =>
            index switch
            {
                0 => X,
                1 => Y,
                2 => Z,
                _ => throw new ArgumentException("Not the right size. Exactly three components , (x,y,z)", nameof(index)),
            };

        #endregion

        #region Constructors

        /// <summary>
        ///     A constructor allowing specification of all three values for a
        ///     <see cref="Vector3D" />
        /// </summary>
        /// <param name="_x">The value that the X component will be initialized to.</param>
        /// <param name="_y">The value that the Y component will be initialized to.</param>
        /// <param name="_z">The value that the Z component will be initialized to.</param>
        public Vector3D(double _x, double _y, double _z)
        {
            x = _x;
            y = _y;
            z = _z;
        }

        /// <summary>
        /// A constructor allowing specification of the vector based on two points
        /// </summary>
        /// <param name="origin_x">The x component value of the begin point</param>
        /// <param name="origin_y">The y component value of the begin point</param>
        /// <param name="origin_z">The z component value of the begin point</param>
        /// <param name="point_x">The x component value of the end point</param>
        /// <param name="point_y">The y component value of the end point</param>
        /// <param name="point_z">The z component value of the end point</param>
        public Vector3D(double origin_x, double origin_y, double origin_z, double point_x, double point_y, double point_z)
        {
            x = point_x - origin_x;
            y = point_y - origin_y;
            z = point_z - origin_z;
        }

        /// <summary>
        /// Constructor that takes two <see cref="Point3D">Points</see> in 3D space
        /// </summary>
        /// <param name="p1">First Point</param>
        /// <param name="p2">Second Point</param>
        public Vector3D(Point3D p1, Point3D p2)
        {
            x = p2.X - p1.X;
            y = p2.Y - p1.Y;
            z = p2.Z - p1.Z;
        }


        /// <summary>
        /// A constructor that takes an array of type double
        /// and converts it into a Vector.
        /// The length of the array must be exactly 3 or 6.
        /// When the length of the array is 3, it is considered that it
        /// represent the x,y,z components of a single vector.
        /// When the length of the array is 6, it is considered that it 
        /// represents two points in 3D space.</summary>
        /// <param name="_xyz"></param>
        public Vector3D(double[] _xyz)
        {
            if (_xyz.Length == 3)
            {
                x = _xyz[0];
                y = _xyz[1];
                z = _xyz[2];
            }
            else if (_xyz.Length == 6)
            {
                // Subtracts the first point from the second, matching the two-point constructors.
                x = _xyz[3] - _xyz[0];
                y = _xyz[4] - _xyz[1];
                z = _xyz[5] - _xyz[2];
            }
            else
            {
                throw new ArgumentException("Not the right size. Exactly three components , (x,y,z)");
            }
        }

        /// <overloads>
        /// A constructor that takes a <see cref="Vector3D"/> as input 
        /// and creates a new <see cref="Vector3D"/>.
        /// </overloads>
        /// <param name="_vector">The 3D vector that is going to be cloned.</param>
        public Vector3D(Vector3D _vector)
        {
            x = _vector.X;
            y = _vector.Y;
            z = _vector.Z;
        }

        #endregion

        #region Operator Overloading

        /// <summary>The "+" operator adds two vectors together and returns the sum</summary>
        /// <remarks>Resultant = (X1+X2,Y1+Y2,Z1+Z2)</remarks>
        /// <param name="_vector1">The Vector3D on the left side of the addition operator</param>
        /// <param name="_vector2">The Vector3D on the right side of the addition operator</param>
        /// <returns>The sum of vector1 and vector2</returns>
        public static Vector3D operator +(Vector3D _vector1, Vector3D _vector2) => new Vector3D((_vector1.X + _vector2.X), (_vector1.Y + _vector2.Y), (_vector1.Z + _vector2.Z));

        /// <summary>The "-" operator subtracts one vector from another and returns the difference</summary>
        /// <param name="_vector1">The Vector3D on the left side of the subtraction operator</param>
        /// <param name="_vector2">The Vector3D on the right side of the subtraction operator</param>
        /// <returns>The difference when vector2 is subtracted from vector1</returns>
        public static Vector3D operator -(Vector3D _vector1, Vector3D _vector2) => new Vector3D((_vector1.X - _vector2.X), (_vector1.Y - _vector2.Y), (_vector1.Z - _vector2.Z));

        /// <summary>The "*" operator multiplies a vector by a scalar. The result is a vector.</summary>
        /// <param name="_scalar1">The scalar value of the multiplication</param>
        /// <param name="_vector1">The vector of the multiplication</param>
        /// <returns>The result of multiplying the _vector1 by the scalar _scalar1</returns>
        public static Vector3D operator *(Vector3D _vector1, double _scalar1) => new Vector3D((_vector1.X * _scalar1), (_vector1.Y * _scalar1), (_vector1.Z * _scalar1));
        public static Vector3D operator *(double _scalar1, Vector3D _vector1) => _vector1 * _scalar1;

        /// <summary>The "/" divides a vector by a scalar and returns the quotient</summary>
        /// <param name="_vector1">The Vector3D on the left side of the division operator</param>
        /// <param name="_scalar1">The scalar value on the right side of the division operator</param>
        /// <returns>The result of dividing the vector1 by the scalar _scalar1</returns>
        public static Vector3D operator /(Vector3D _vector1, double _scalar1) => new Vector3D(_vector1.X / _scalar1, _vector1.Y / _scalar1, _vector1.Z / _scalar1);

        /// <summary>Negates components of a vector</summary>
        /// <param name="_vector1">The vector to be negated</param>
        /// <returns>Returns the negated value of vector1</returns>
        public static Vector3D operator -(Vector3D _vector1) => new Vector3D(-_vector1.X, -_vector1.Y, -_vector1.Z);

        /// <summary>Positive Version of the vector</summary>
        /// <param name="_vector1">The vector to be Positive</param>
        /// <returns>Returns the Positive value of vector1</returns>
        public static Vector3D operator +(Vector3D _vector1) => new Vector3D(_vector1.X, _vector1.Y, _vector1.Z);

        /// <summary>less operator, compares the lengths of the vectors.</summary>
        /// <param name="_vector1">The vector to be on the left side of the operator</param>
        /// <param name="_vector2">The Vector to be on the right side of the operator</param>
        /// <returns>True if the length of _vector1 is less than the length of _vector2.</returns>
        public static bool operator <(Vector3D _vector1, Vector3D _vector2) => _vector1.Length < _vector2.Length;


        /// <summary>More operator, compares the lengths of the vectors.</summary>
        /// <param name="_vector1">The vector to be on the left side of the operator</param>
        /// <param name="_vector2">The Vector to be on the right side of the operator</param>
        /// <returns>True if the length of _vector1 is greater than the length of _vector2.</returns>
        public static bool operator >(Vector3D _vector1, Vector3D _vector2) => _vector1.Length > _vector2.Length;

        /// <summary>less Than or Equal Than</summary>
        /// <param name="_vector1">The vector to be compared</param>
        /// <param name="_vector2">The vector that the left vector should be less or equal than</param>
        /// <returns>True if the length of _vector1 is less or equal than the length of _vector2.</returns>
        public static bool operator <=(Vector3D _vector1, Vector3D _vector2) => _vector1.Length <= _vector2.Length;

        /// <summary>more Than or Equal Than</summary>
        /// <param name="_vector1">The vector to be compared</param>
        /// <param name="_vector2">The vector that the left vector should be greater or equal than</param>
        /// <returns>True if the length of _vector1 is greater or equal than the length of _vector2.</returns>
        public static bool operator >=(Vector3D _vector1, Vector3D _vector2) => _vector1.Length >= _vector2.Length;

        /// <summary>
        /// Equal
        /// </summary>
        /// <param name="_vector1">The vector to be on the left side of the operator</param>
        /// <param name="_vector2">The Vector to be on the right side of the operator</param>
        /// <returns></returns>
        public static bool operator ==(Vector3D _vector1, Vector3D _vector2) => _vector1.X == _vector2.X && _vector1.Y == _vector2.Y && _vector1.Z == _vector2.Z;

        /// <summary>
        /// Not Equal
        /// </summary>
        /// <param name="_vector1">The vector to be on the left side of the operator</param>
        /// <param name="_vector2">The Vector to be on the right side of the operator</param>
        /// <returns></returns>
        public static bool operator !=(Vector3D _vector1, Vector3D _vector2) => !(_vector1 == _vector2);

        #endregion

        #region Mathematical Functions and Methods

        /// <summary>
        /// Multiplyg the vector with a 3x3 matrix (represented as double [])
        /// </summary>
        /// <remarks>
        /// Matrix must represent a valid 3x3 matrix
        /// </remarks>
        /// <param name="M">Matrix</param>
        /// <param name="vec">Vector</param>
        /// <returns>resultant vector</returns>
        public static Vector3D Multiply3x3(double[] M, Vector3D vec)
        {
            return new Vector3D(
                M[0] * vec.x + M[1] * vec.y + M[2] * vec.z, // x component
                M[3] * vec.x + M[4] * vec.y + M[5] * vec.z, // y component
                M[6] * vec.x + M[7] * vec.y + M[8] * vec.z);// z component
        }

        /// <inheritdoc cref="Scale(Vector3D,double)"/>
        public Vector3D ScaleBy(double _scaleFactor)
        {
            // This multiplies every component by the factor and does not take the factor as a
            // target length, unlike Scale.
            return _scaleFactor * this;
        }

        /// <inheritdoc cref="Scale(Vector3D,double)"/>
        public static Vector3D Scale(Vector3D _vector, double magnitude)
        {
            // Check if Magnitude is negative
            if (magnitude < 0)
                throw new ArgumentOutOfRangeException(nameof(magnitude), magnitude, "magnitude must be greater than 0");

            // Check if original vector is Zero Vector3D
            if (_vector == new Vector3D(0, 0, 0))
                throw new ArgumentException("Cannot change magnitude to Vector3D(0,0,0)", nameof(_vector));

            // Rescales to the requested length by the ratio of target to current magnitude.
            // Example: (3,4,0) scaled to 10 multiplies by 10/5 and gives (6,8,0). A magnitude of 0
            // yields the zero vector.
            return _vector * (magnitude / _vector.Magnitude);
        }

        /// <inheritdoc cref="Scale(Vector3D,double)"/>
        public Vector3D Scale(double magnitude)
        {
            return Scale(this, magnitude);
        }

        /// <summary>
        /// Calculates the cross product of two vectors
        /// </summary>
        /// <param name="_vector1"></param>
        /// <returns></returns>
        public static Vector3D CrossProduct(Vector3D _vector1, Vector3D _vector2)
        {
            return new Vector3D((_vector1.Y * _vector2.Z - _vector1.Z * _vector2.Y),
                (_vector1.Z * _vector2.X - _vector1.X * _vector2.Z),
                (_vector1.X * _vector2.Y - _vector1.Y * _vector2.X));

        }
        public Vector3D CrossProduct(Vector3D _vector1)
        {
            return CrossProduct(this, _vector1);
        }


        /// <summary>
        /// Returns the dot product (aka scalar product) of two vectors
        /// </summary>
        /// <param name="_vector1"></param>
        /// <returns></returns>
        public static double DotProduct(Vector3D _vector1, Vector3D _vector2)
        {
            return _vector1.X * _vector2.X + _vector1.Y * _vector2.Y + _vector1.Z * _vector2.Z;
        }
        public double DotProduct(Vector3D _vector1)
        {
            return DotProduct(this, _vector1);
        }


        /// <summary>
        /// Triplet Dot Product for three vectors ((u × v) ⋅ w). Use this method when dealing with 3D analysis.
        /// </summary>
        /// <param name="_vector1">First Vector</param>
        /// <param name="_vector2">Second Vector</param>
        /// <param name="_vector3">Third Vector</param>
        /// <returns>Scalar value</returns>
        public static double TripleDotProduct(Vector3D _vector1, Vector3D _vector2, Vector3D _vector3)
        {
            return DotProduct(CrossProduct(_vector1, _vector2), _vector3);
        }
        public double TripleDotProduct(Vector3D other_v1, Vector3D other_v2)
        {
            return DotProduct(CrossProduct(this, other_v1), other_v2);
        }




        /// <overloads> 
        /// Provides Normalization for a Vector. If the Vector is a zero Vector or
        /// cannot be normalized after the infinity check, an exception is thrown.
        /// </overloads>
        /// <returns>Normalized Vector as <see cref="Vector3D"/></returns>
        /// <exception cref="System.ArgumentNullException">
        /// thrown if a Zero, infinite or NaN Vector is passed to this method.
        /// </exception>
        public static Vector3D Normalize(Vector3D _vector1)
        {
            // A component near double.MaxValue overflows the squared sum to infinity, so such
            // vectors are first reduced to a direction of +1, -1 or 0 per component before the
            // zero and NaN checks below.
            if (double.IsInfinity(_vector1.Magnitude))
            {
                _vector1 = NormalizeWithInfinityCheck(_vector1);
                if (_vector1.IsNaN())
                    throw new ArgumentNullException("magnitude is infinite. Cannot normalize this vector." + _vector1);
            }

            // Checked after the infinity pass, because that pass can turn an infinite vector into
            // a finite one.
            if (_vector1.Magnitude == 0.0)
            {
                throw new ArgumentNullException("magnitude is 0.0. Cannot normalize this vector." + _vector1);
            }

            if (_vector1.IsNaN())
                throw new ArgumentNullException("magnitude is infinite. Cannot normalize this vector." + _vector1);

            // At this point the magnitude is finite and non-zero, so the division inside cannot
            // produce NaN from a zero length.
            return NormalizeOrNaN(_vector1);
        }

        /// <overloads> 
        /// Continues to be a normalized vector even if it is given zero vector
        /// The zero vector is substituted with :
        /// Vector {0, 0, 0}
        /// A vector containing NaN is substituted with the NaN vector.
        /// </overloads>
        /// <returns>Normalized Vector as <see cref="Vector3D"/></returns>
        public static Vector3D NormalizeOrDefault(Vector3D _vector1)
        {
            // Unlike Normalize, this never throws: zero maps to Origin and NaN maps to the NaN
            // vector.
            _vector1 = NormalizeWithInfinityCheck(_vector1);
            if (_vector1.Magnitude == 0)
                return Origin;
            if (_vector1.IsNaN())
                return NaN;

            return NormalizeOrNaN(_vector1);
        }

        public Vector3D Normalize()
        {
            return Normalize(this);
        }

        public Vector3D NormalizeOrDefault()
        {
            return NormalizeOrDefault(this);
        }

        /// <summary> 
        /// Divides the vector by its magnitude. A zero vector yields NaN components.
        /// </summary>
        /// <returns>Normalized Vector as <see cref="Vector3D"/></returns>
        private static Vector3D NormalizeOrNaN(Vector3D _vector1)
        {
            // Multiplying by one reciprocal replaces three divisions. A zero magnitude gives an
            // infinite factor, and 0 times infinity gives NaN components.
            var inverseMagnitude = 1.0 / _vector1.Magnitude;
            return new Vector3D(_vector1.X * inverseMagnitude, _vector1.Y * inverseMagnitude, _vector1.Z * inverseMagnitude);
        }



        /// <summary>
        /// Returns the cross product of the two plane edge vectors from P0, which is the plane
        /// normal. It is not scaled to unit length, so its length equals the area of the
        /// parallelogram spanned by the edges.
        /// </summary>
        public static Vector3D NormalizeWithPlane(Plane3D myPlane)
        {
            var org = myPlane.P0();
            var bP1 = myPlane.P1();
            var bP2 = myPlane.P2();

            var vectorA = new Vector3D((bP1.X - org.X), (bP1.Y - org.Y), (bP1.Z - org.Z));
            var vectorB = new Vector3D((bP2.X - org.X), (bP2.Y - org.Y), (bP2.Z - org.Z));

            return CrossProduct(vectorA, vectorB);
        }

        private static Vector3D NormalizeWithInfinityCheck(Vector3D _vector1)
        {
            if (Double.IsInfinity(_vector1.Magnitude))
            {
                // Infinite components become +1 or -1 and zero stays 0. Any finite non-zero
                // component becomes NaN, so a vector such as (inf, 5, 0) comes out as (1, NaN, 0),
                // and callers test for NaN afterwards.
                var infinityX = _vector1.X == 0 ? 0 : _vector1.X == 0 ? 0 : Double.IsPositiveInfinity(_vector1.X) ? 1 :
                    Double.IsNegativeInfinity(_vector1.X) ? -1 : Double.NaN;

                var infinityY = _vector1.Y == 0 ? 0 : _vector1.Y == 0 ? 0 : Double.IsPositiveInfinity(_vector1.Y) ? 1 :
                    Double.IsNegativeInfinity(_vector1.Y) ? -1 : Double.NaN;

                var infinityZ = _vector1.Z == 0 ? 0 : _vector1.Z == 0 ? 0 : Double.IsPositiveInfinity(_vector1.Z) ? 1 :
                    Double.IsNegativeInfinity(_vector1.Z) ? -1 : Double.NaN;

                return new Vector3D(infinityX, infinityY, infinityZ);
            }
            else
                return _vector1;

        }


        /// <summary>Calculates the distance between two vector.</summary>
        /// <param name="_vector1">First vector.</param>
        /// <param name="_vector2">second Vector.</param>
        /// <returns>Distance between the two Vector 3D</returns>
        public static double Distance(Vector3D _vector1, Vector3D _vector2)
        {
            return Math.Sqrt((_vector1.X - _vector2.X) * (_vector1.X - _vector2.X) 
                           + (_vector1.Y - _vector2.Y) * (_vector1.Y - _vector2.Y)
                           + (_vector1.Z - _vector2.Z) * (_vector1.Z - _vector2.Z));
        }
        public double Distance(Vector3D vector1) => Distance(this, vector1);


        /// <overloads> 
        /// Calculates the angle between two vectors.
        ///</overloads>
        /// <param name="_vector1">First vector.</param>
        /// <param name="_vector2">Second Vector.</param>
        public static double Angle(Vector3D _vector1, Vector3D _vector2)
        {
            // The exact-equality shortcut avoids the rounding error acos would show near 1 for
            // identical vectors.
            if (_vector1 == _vector2)
                return 0;
            // The dot product is clamped to [-1, 1] because rounding can push it slightly outside,
            // which would make Math.Acos return NaN. The result is in radians, in [0, pi].
            return
                (Math.Acos(Math.Max(-1.0, Math.Min(1.0, NormalizeOrDefault(_vector1).DotProduct(NormalizeOrDefault(_vector2))))));
        }
        public double Angle(Vector3D vector1) => Angle(this, vector1);

        /// <summary>Compares two vectors, returns the longer one.</summary>
        /// <param name="_vector1">First vector.</param>
        /// <param name="_vector2">Second vector.</param>
        /// <returns>the vector with the greater length; _vector1 when the lengths are equal.</returns>
        public static Vector3D Max(Vector3D _vector1, Vector3D _vector2) => _vector1 >= _vector2 ? _vector1 : _vector2;
        public Vector3D Max(Vector3D vector1) => Max(this, vector1);


        /// <summary>Compares two vectors, returns the shorter one.</summary>
        /// <param name="_vector1">First vector.</param>
        /// <param name="_vector2">Second vector.</param>
        /// <returns>the vector with the smaller length; _vector1 when the lengths are equal.</returns>
        public static Vector3D Min(Vector3D _vector1, Vector3D _vector2) => _vector1 <= _vector2 ? _vector1 : _vector2;
        public Vector3D Min(Vector3D vector1) => Min(this, vector1);

        /// <summary>Rotates this Vector around the X Axis by the Radiant value given.</summary>
        /// <param name="_Radiant">Radiant value of rotation</param>
        /// <returns>Rotated Vector</returns>
        public Vector3D RotateAroundX(double _Radiant)
        {
            return Vector3D.RotateAroundX(this, _Radiant);
        }

        public static Vector3D RotateAroundX(Vector3D _vector1, double _Radiant)
        {
            var newX = _vector1.X;
            // A right-handed rotation about X by the angle in radians. Example: (0,1,0) by pi/2
            // gives about (0,0,1).
            var newY = (_vector1.Y * Math.Cos(_Radiant)) - (_vector1.Z * Math.Sin(_Radiant));
            var newZ = (_vector1.Y * Math.Sin(_Radiant)) + (_vector1.Z * Math.Cos(_Radiant));
            return (new Vector3D(newX, newY, newZ));


        }

        /// <summary>
        /// Rotates about a line parallel to X through (y, z) = (_YAxisOffset, zOff). Example: the
        /// point (0,2,1) about the line through (y,z)=(1,1) by pi/2 gives about (0,1,2).
        /// </summary>
        public static Vector3D RotateAroundX(Vector3D _vector1, double _YAxisOffset, double zOff, double _Radiant)
        {
            var newX = _vector1.X;
            var newY = (_vector1.Y * Math.Cos(_Radiant)) - (_vector1.Z * Math.Sin(_Radiant)) + (_YAxisOffset * (1 - Math.Cos(_Radiant)) + zOff * Math.Sin(_Radiant));
            var newZ = (_vector1.Y * Math.Sin(_Radiant)) + (_vector1.Z * Math.Cos(_Radiant)) + (zOff * (1 - Math.Cos(_Radiant)) - _YAxisOffset * Math.Sin(_Radiant));
            return (new Vector3D(newX, newY, newZ));
        }


        public Vector3D RotateAroundX(double _YAxisOffset, double zOff, double _Radiant)
        {
            return Vector3D.RotateAroundX(this, _YAxisOffset, zOff, _Radiant);
        }


        /// <summary>Rotates this vector around the Y Axis.</summary>
        /// <param name="_Radiant">Angle of rotation in radians</param>
        /// <returns>Rotated Vector</returns>
        public Vector3D RotateAroundY(double _Radiant) => RotateAroundY(this, _Radiant);

        public static Vector3D RotateAroundY(Vector3D _vector1, double _Radiant)
        {
            // A right-handed rotation about Y: (1,0,0) by pi/2 gives about (0,0,-1).
            var newX = (_vector1.Z * Math.Sin(_Radiant)) + (_vector1.X * Math.Cos(_Radiant));
            var newY = _vector1.Y;
            var newZ = (_vector1.Z * Math.Cos(_Radiant)) - (_vector1.X * Math.Sin(_Radiant));

            return (new Vector3D(newX, newY, newZ));
        }

        public Vector3D RotateAroundY(double _XAxisOffset, double zOff, double _Radiant) =>
            RotateAroundY(this, _XAxisOffset, zOff, _Radiant);


        /// <summary>
        /// Rotates about a line parallel to Y through the given x and z offsets. The offset terms
        /// are computed the same way as in the X and Z overloads.
        /// </summary>
        public static Vector3D RotateAroundY(Vector3D _vector1, double _XAxisOffset, double zOff, double _Radiant)
        {
            var newX = (_vector1.Z * Math.Sin(_Radiant)) + (_vector1.X * Math.Cos(_Radiant)) + (_XAxisOffset * (1 - Math.Cos(_Radiant)) - zOff * Math.Sin(_Radiant));
            var newY = _vector1.Y;
            var newZ = (_vector1.Z * Math.Cos(_Radiant)) - (_vector1.X * Math.Sin(_Radiant)) + (zOff * (1 - Math.Cos(_Radiant)) + _XAxisOffset * Math.Sin(_Radiant));

            return (new Vector3D(newX, newY, newZ));
        }


        public static Vector3D RotateAroundZ(Vector3D _vector1, double _Radiant)
        {
            // A right-handed rotation about Z: (1,0,0) by pi/2 gives about (0,1,0).
            var newX = (_vector1.X * Math.Cos(_Radiant)) - (_vector1.Y * Math.Sin(_Radiant));
            var newY = (_vector1.X * Math.Sin(_Radiant)) + (_vector1.Y * Math.Cos(_Radiant));

            var newZ = _vector1.Z;
            return (new Vector3D(newX, newY, newZ));
        }
        public Vector3D RotateAroundZ(double _Radiant) => RotateAroundZ(this, _Radiant);


        /// <summary>
        /// Rotates about a line parallel to Z through (x, y) = (_XAxisOffset, _YAxisOffset).
        /// </summary>
        public static Vector3D RotateAroundZ(Vector3D _vector1, double _XAxisOffset, double _YAxisOffset, double _Radiant)
        {
            var newX = (_vector1.X * Math.Cos(_Radiant)) - (_vector1.Y * Math.Sin(_Radiant)) + (_XAxisOffset * (1 - Math.Cos(_Radiant)) + _YAxisOffset * Math.Sin(_Radiant));
            var newY = (_vector1.X * Math.Sin(_Radiant)) + (_vector1.Y * Math.Cos(_Radiant)) + (_YAxisOffset * (1 - Math.Cos(_Radiant)) - _XAxisOffset * Math.Sin(_Radiant));
            var newZ = _vector1.Z;
            return (new Vector3D(newX, newY, newZ));
        }
        public Vector3D RotateAroundZ(double _XAxisOffset, double _YAxisOffset, double _Radiant) => 
            RotateAroundZ(this, _XAxisOffset, _YAxisOffset, _Radiant);


        /// <summary>Projection of the Vector in current direction.</summary>
        /// <param name="_direction">Direction of the projection.</param>
        /// <returns>Projected Vector in Direction.</returns>
        public static Vector3D Projection(Vector3D _vector1, Vector3D _vector2)
        {
            // Computes (v·d / |d|^2) d, the component of _vector1 along _vector2. Example: (2,3,0)
            // on (1,0,0) gives (2,0,0). A zero direction divides by zero and gives NaN components.
            return new Vector3D(_vector2 * ((_vector1.DotProduct(_vector2)) / Math.Pow(_vector2.Magnitude, 2)));
        }
        public Vector3D Projection(Vector3D _direction) => Projection(this, _direction);


        /// <summary>Rejection of the Vector in current direction.</summary>
        /// <param name="_direction">Direction of the rejection</param>
        /// <returns>Rejected Vector</returns>
        public static Vector3D Rejection(Vector3D _vector1, Vector3D _vector2)
        {
            // This is the part of _vector1 perpendicular to _vector2. Adding it to the projection
            // gives back the original vector.
            return (_vector1 - _vector1.Projection(_vector2));
        }
        public Vector3D Rejection(Vector3D _direction) => Rejection(this, _direction);


        /// <summary>Vector Reflection.</summary>
        /// <param name="_reflector">Vector to reflect this vector against</param>
        /// <returns>Reflected vector</returns>
        public Vector3D Reflection(Vector3D _reflector)
        {
            // Assigning to this changes the stored vector as well as returning it, unlike the
            // static overload, which returns a new value.
            this = Reflection(this, _reflector);
            return this;
        }

        public static Vector3D Reflection(Vector3D _vector1, Vector3D _vector2)
        {
            // When the vectors are perpendicular (angle pi/2 within double.Epsilon), the result is
            // simply the negated vector.
            if (Math.Abs(Math.Abs(_vector1.Angle(_vector2)) - Math.PI / 2) < double.Epsilon)
            {
                return -_vector1;
            }
            else
            {
                // Computes 2·proj − v, the mirror of v about the _vector2 direction, then rescales
                // it to the original length. Scale throws if the mirror is the zero vector, for
                // example when _vector1 is zero.
                var r = new Vector3D((2 * _vector1.Projection(_vector2) - _vector1));

                return r.Scale(_vector1.Magnitude);
            }
        }

        #endregion

        #region String related Methods

        /// <summary>
        /// Returns a string representation of the vector with ordinal values.
        /// </summary>
        /// <returns>A string presenting the vector.</returns>
        public override string ToString()
        {
            return ToString(null, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Returns a string representation of the vector with ordinal values.
        /// </summary>
        /// <returns>A string presenting the vector.</returns>
        public string ToString(IFormatProvider formatProvider)
        {
            return ToString(null, formatProvider);
        }
        public string ToString(string format, IFormatProvider formatProvider)
        {
            // A null provider falls back to the invariant culture, so the default output always
            // uses '.' for decimals.
            var numberFormatInfo = formatProvider == null
                ? CultureInfo.InvariantCulture.NumberFormat
                : NumberFormatInfo.GetInstance(formatProvider);
            // The component separator switches to ';' when the culture uses ',' as its decimal
            // mark, so the output stays readable. Example: in such a culture the vector prints as
            // "(1,5; 2; 3)".
            var separator = numberFormatInfo.NumberDecimalSeparator == "," ? ";" : ",";
            return string.Format("({1}{0} {2}{0} {3})", separator, X.ToString(format, numberFormatInfo),
                Y.ToString(format, numberFormatInfo), Z.ToString(format, numberFormatInfo));
        }

        /// <summary>
        /// Returns a string representation of the vector with Cartesian notation.
        /// </summary>
        /// <returns>A string presenting the vector in Cartesian notation.</returns>
        public string ToVerboseString()
        {
            string verboseString = null;
            // The unit-vector test here uses exact equality with 1.0, so a normalized vector that
            // is off by rounding is labelled positional.
            verboseString += this.IsUnitVector()
                ? "Unit vector composing of "
                : "Positional vector composing of ";
            verboseString += $"( x={X}, y={Y}, z={Z} )";
            verboseString += " of magnitude " + Magnitude;

            return verboseString;
        }

        /// <summary>
        /// Tries to parse a string into a double value
        /// </summary>
        /// <param name="s">The string to parse.</param>
        /// <param name="formatProvider">The format provider; when null, commas are treated as decimal points and the invariant culture is used.</param>
        /// <param name="result">The parsed value.</param>
        /// <returns>True if the string was parsed.</returns>
        private static bool TryParseDouble(string s, IFormatProvider formatProvider, out double result)
        {
            // With no provider, every ',' becomes '.' and the string is parsed with the invariant
            // culture. Grouping commas are therefore not supported, and s must not be null.
            if (formatProvider == null)
            {
                //default string to double converter does not work with any culture that uses "," instead of "." (Dutch, Greek, etc)

                return double.TryParse(s.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture,
                    out result);
            }
            else
            {
                return double.TryParse(s, NumberStyles.Float, formatProvider, out result);
            }
        }

        #endregion

        #region Equality Checking

        /// <summary>
        /// Returns a hash code for the vector.
        /// </summary>
        /// <returns>
        /// A hash code for the vector.
        /// </returns>
        public override int GetHashCode()
        {
            // Overflow is allowed to wrap, and each step mixes in the next component with the
            // multiplier 397.
            unchecked
            {
                var hashCode = x.GetHashCode();
                hashCode = (hashCode * 397) ^ (y.GetHashCode());
                hashCode = (hashCode * 397) ^ (z.GetHashCode());
                return hashCode;
            }
        }
        public override bool Equals(object obj)
        {
            if (obj is Vector3D)
            {
                var other = (Vector3D)obj;
                // Object equality goes through IEquatable.Equals, which uses double.Equals. NaN
                // therefore equals NaN here, whereas operator == reports it as unequal.
                return other.Equals(this);
            }

            return false;
        }

        /// <summary>IEquatable is simply about equality of the value of the object.</summary>
        /// <param name="vector1">The instance that is implementing the Equals method.</param>
        /// <returns>
        /// true if the object is equal to the <paramref name="vector1" /> parameter; otherwise, false.
        /// </returns>
        public bool Equals(object vector1, double tolerance)
        {
            if (vector1 is Vector3D)
            {
                return Equals((Vector3D)vector1, tolerance);
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Exact per-component equality with no tolerance. Use the tolerance overload for computed
        /// values.
        /// </summary>
        public bool Equals(Vector3D other) => X.Equals(other.X) && Y.Equals(other.Y) && Z.Equals(other.Z);

        public bool Equals(Vector3D other, double tolerance)
        {
            return
                Numeric.EpsilonEqual(X, other.X, tolerance) &&
                Numeric.EpsilonEqual(Y, other.Y, tolerance) &&
                Numeric.EpsilonEqual(Z, other.Z, tolerance);
        }


        #endregion

        #region Comparison Methods

        /// <summary>
        /// CompareTo method is a method that is widely used by .NET Framework. It is about comparing the size of the value of the object.
        /// </summary>
        /// <param name="other">An object to compare with this vector.</param>
        /// <returns>
        /// 0 if the Lengths  of two objects are equal; otherwise, it returns -1 if this object is smaller than <param name="other"> otherwise +1</param>
        /// </returns>
        public int CompareTo(Vector3D other)
        {
            // Orders by length only, so CompareTo returns 0 for any two vectors of equal length,
            // even when their directions differ.
            if (this < other) return -1;
            if (this > other) return 1;

            return 0;
        }
        public int CompareTo(object obj)
        {
            if (obj is Vector3D) return CompareTo((Vector3D)obj);

            throw new ArgumentException(
               "Can only compare two Vector3D objects" +
                    "\n" + "The argument provided is a type of " + obj.GetType(), nameof(obj));
        }

        /// <overloads>
        /// CompareTo method is a method that compares the size of the value of two objects, with tolerance.
        /// </overloads>
        /// <param name="vector1">An object to compare with this vector.</param>
        /// <param name="tolerance">DEsired tolearance to be considered equal</param>
        /// <returns>1 if [this] is greater than vector1
        /// -1 if [this] is less than vector1
        /// 0 if [this] is 'equal' to vector1
        /// </returns>
        public int CompareTo(Vector3D vector1, double tolerance)
        {
            // Two vectors whose squared length overflows to infinity compare equal, because their
            // lengths cannot be told apart.
            var inf = (double.IsInfinity(this.SummateComponentsSquared()) && double.IsInfinity(vector1.SummateComponentsSquared()));
            // Tolerance equality is per component, so two vectors of equal length that differ in
            // direction fall through to the length comparison. Neither is shorter, so the result
            // is 1.
            if (Equals(vector1, tolerance) || inf) return 0;
            if (this < vector1) return -1;

            return 1;
        }
        public int CompareTo(object vector1, double tolerance)
        {
            if (vector1 is Vector3D) return CompareTo((Vector3D)vector1, tolerance);

            throw new ArgumentException(
               "Can only compare two Vector3D objects" +
                    "\n" + "The argument should be a type of " + vector1.GetType(), nameof(vector1));
        }
        #endregion

        #region Arithmetic - Mathematics

        #region Summation

        /// <summary>Summates the components of a vector</summary>
        /// <param name="_vector1">Vector3D on which the function is applied</param>
        /// <returns>Summation of the components</returns>
        public static double SummateComponents(Vector3D _vector1) => _vector1.X + _vector1.Y + _vector1.Z;
        public double SummateComponents() => SummateComponents(this);

        #endregion

        #region Power

        /// <summary>Summates the squared components of a vector</summary>
        /// <param name="_vector1">Vector3D on which the function is applied</param>
        /// <returns>Summation of the components squared</returns>
        public static double SummateComponentsSquared(Vector3D _vector1) => SquareComponents(_vector1).SummateComponents();
        public double SummateComponentsSquared() => SummateComponentsSquared(this);

        /// <summary>Power of the Components</summary>
        /// <param name="_vector1">Vector3D on which the function is applied</param>
        /// <returns>Vector3D with X=x^power, Y = Y^power, Z=z^power</returns>
        public static Vector3D PowerComponents(Vector3D _vector1, double power)
        {
            return new Vector3D(Math.Pow(_vector1.X, power), Math.Pow(_vector1.Y, power), Math.Pow(_vector1.Z, power));
        }
        public Vector3D PowerComponents(double power) => PowerComponents(this, power);

        #endregion

        #region Square Root

        /// <summary>Square Root of the Components</summary>
        /// <param name="_vector1">Vector3D on which the function is applied</param>
        /// <returns>Vector3D with X=sqrt(X), Y = sqrt(Y), Z=sqrt(Z)</returns>
        public static Vector3D SqrtComponents(Vector3D _vector1)
        {
            // A negative component gives a NaN component.
            return new Vector3D(Math.Sqrt(_vector1.X), Math.Sqrt(_vector1.Y), Math.Sqrt(_vector1.Z));
        }

        public Vector3D SqrtComponents() => SqrtComponents(this);

        /// <summary>Squares the components.</summary>
        public static Vector3D SquareComponents(Vector3D _vector1) => _vector1.PowerComponents(2);

        public Vector3D SquareComponents() => SquareComponents(this);


        #endregion

        #region Rounding

        /// <summary>Rounds a number to its closest integer</summary>
        /// <param name="_vector1">Vector to round</param>
        /// <returns>Vector3D rounded</returns>
        public static Vector3D Round(Vector3D _vector1)
        {
            return new Vector3D(Math.Round(_vector1.X), Math.Round(_vector1.Y), Math.Round(_vector1.Z));
        }

        /// <summary>Rounds to the nearest number depending on the digits</summary>
        /// <param name="_vector1">Vector to round</param>
        /// <param name="digits"> Digits to round to</param>
        /// <returns>Vector3D rounded</returns>
        public static Vector3D Round(Vector3D _vector1, int digits)
        {
            return new Vector3D(Math.Round(_vector1.X, digits), Math.Round(_vector1.Y, digits), Math.Round(_vector1.Z, digits));
        }

        /// <summary>Rounds to the nearest number depending on the MidPoint Rounding mode</summary>
        /// <param name="_vector1">Vector to round</param>
        /// <param name="mode">MidPointRounding</param>
        /// <returns>Vector3D rounded</returns>
        public static Vector3D Round(Vector3D _vector1, MidpointRounding mode)
        {
            return new Vector3D(Math.Round(_vector1.X, mode), Math.Round(_vector1.Y, mode), Math.Round(_vector1.Z, mode));
        }

        /// <summary>Rounds to the nearest number depending on the digits and off the MidPoint Rounding mode</summary>
        /// <param name="_vector1">Vector to round</param>
        /// <param name="digits">Digits to round to</param>
        /// <param name="mode">MidPointRounding</param>
        /// <returns>Vector3D rounded</returns>
        public static Vector3D Round(Vector3D _vector1, int digits, MidpointRounding mode)
        {
            return new Vector3D(Math.Round(_vector1.X, digits, mode), Math.Round(_vector1.Y, digits, mode), Math.Round(_vector1.Z, digits, mode));
        }



        /// <summary>Rounds a number to its closest integer</summary>
        /// <returns>Vector3D rounded</returns>
        public Vector3D Round()
        {
            return new Vector3D(Math.Round(X), Math.Round(Y), Math.Round(Z));
        }

        /// <summary>Rounds to the nearest number depending on the digits</summary>
        /// <param name="digits">Digits to round to</param>
        /// <returns>Vector3D rounded</returns>
        public Vector3D Round(int digits)
        {
            return new Vector3D(Math.Round(X, digits), Math.Round(Y, digits), Math.Round(Z, digits));
        }

        /// <summary>Rounds to the nearest number depending on the MidPoint Rounding mode</summary>
        /// <param name="mode">MidPointRounding</param>
        /// <returns>Vector3D rounded</returns>
        public Vector3D Round(MidpointRounding mode)
        {
            return new Vector3D(Math.Round(X, mode), Math.Round(Y, mode), Math.Round(Z, mode));
        }

        /// <summary>Rounds to the nearest number depending on the digits and off the MidPoint Rounding mode</summary>
        /// <param name="digits">Digits to round to</param>
        /// <param name="mode">MidPointRounding</param>
        /// <returns>Vector3D rounded</returns>
        public Vector3D Round(int digits, MidpointRounding mode)
        {
            return new Vector3D(Math.Round(X, digits, mode), Math.Round(Y, digits, mode), Math.Round(Z, digits, mode));
        }

        #endregion

        #region Perpendicular


        /// <summary>
        /// Check if a vector is perpendicular to this one
        /// </summary>
        /// <param name="_vector1">Vector in question</param>
        /// <param name="_vector2">Vector in question</param>
        /// <returns>Returns true if the given vector is perpendicular to this one</returns>
        public static bool IsPerpendicular(Vector3D _vector1, Vector3D _vector2, double tolerance)
        {
            // The infinity pass turns finite non-zero components into NaN when another component
            // is infinite. A NaN dot product then makes the test false.
            _vector1 = NormalizeWithInfinityCheck(_vector1);
            _vector2 = NormalizeWithInfinityCheck(_vector2);
            // A zero vector is never treated as perpendicular, even though its dot product with
            // anything is 0.
            if (_vector1 == Zero || _vector2 == Zero)
                return false;
            return Numeric.EpsilonEqual(_vector1.DotProduct(_vector2), 0d, tolerance);
        }
        public static bool IsPerpendicular(Vector3D _vector1, Vector3D _vector2)
        {
            _vector1 = NormalizeWithInfinityCheck(_vector1);
            _vector2 = NormalizeWithInfinityCheck(_vector2);
            if (_vector1 == Zero || _vector2 == Zero)
                return false;
            // An exact zero test: rounding error in the dot product makes nearly perpendicular
            // vectors report false.
            return _vector1.DotProduct(_vector2).Equals(0.0);
        }
        public bool IsPerpendicular(Vector3D vector1) => IsPerpendicular(this, vector1);
        public bool IsPerpendicular(Vector3D vector1, double tolerance) => IsPerpendicular(this, vector1, tolerance);



        #endregion

        #region Pending

        /// <returns>True if this vector is a back-face (with respect to the provided line of sight)</returns>
        /// <param name="normal">This Vector</param>
        /// <param name="lineOfSight">Line of sight</param>
        public static bool IsBackFace(Vector3D normal, Vector3D lineOfSight) => normal.DotProduct(lineOfSight) < 0d;

        public bool IsBackFace(Vector3D lineOfSight) => IsBackFace(this, lineOfSight);

        #endregion

        /// <summary>
        ///     Checks if any component of a Vector is Equal to NaN.
        ///     Generally this Function is a simple convenience to be aware of when Division By Zero occurs.
        /// </summary>
        /// <param name="_vector1">Vector to check</param>
        /// <returns>if there is any occurrence of NaN</returns>
        public static bool IsNaN(Vector3D _vector1) => (double.IsNaN(_vector1.X) || double.IsNaN(_vector1.Y) || double.IsNaN(_vector1.Z));
        public bool IsNaN() => IsNaN(this);

        public bool IsUnitVector() => IsUnitVector(this);
        public bool IsUnitVector(double tolerance) => IsUnitVector(this, tolerance);
        /// <summary>
        /// An exact comparison with 1.0. Use the tolerance overload for computed vectors.
        /// </summary>
        public static bool IsUnitVector(Vector3D _vector1) => _vector1.Magnitude == 1.0;
        public static bool IsUnitVector(Vector3D _vector1, double tolerance) => Numeric.EpsilonEqual(_vector1.Magnitude, 1, tolerance);
        #endregion

    }
}
