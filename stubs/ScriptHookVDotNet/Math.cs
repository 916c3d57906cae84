// Stand-in for the script host's GTA.Math.Vector3 (the members the scripts call).
using System;

namespace GTA.Math
{
    public struct Vector3
    {
        public float X, Y, Z;
        static readonly Random Rng = new Random();

        public Vector3(float x, float y, float z) { X = x; Y = y; Z = z; }

        public static Vector3 Zero => new Vector3(0, 0, 0);
        public float Length() => (float)System.Math.Sqrt(X * X + Y * Y + Z * Z);
        public float DistanceTo(Vector3 other) => (this - other).Length();

        /// <summary>A random point at the given distance from this one, on the same height.</summary>
        public Vector3 Around(float distance)
        {
            double a = Rng.NextDouble() * 2 * System.Math.PI;
            return this + new Vector3((float)System.Math.Cos(a) * distance, (float)System.Math.Sin(a) * distance, 0);
        }

        public static Vector3 Add(Vector3 a, Vector3 b) => a + b;
        public static Vector3 Multiply(Vector3 v, float f) => v * f;
        public static Vector3 operator +(Vector3 a, Vector3 b) => new Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3 operator -(Vector3 a, Vector3 b) => new Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3 operator *(Vector3 v, float f) => new Vector3(v.X * f, v.Y * f, v.Z * f);
        public override string ToString() => $"({X:0.#}, {Y:0.#}, {Z:0.#})";
    }
}
