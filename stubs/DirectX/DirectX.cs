// Stand-in for Managed DirectX (Windows only): it draws nothing; its matrices, ray test and file loading are real.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using M = System.Numerics.Matrix4x4;
using N = System.Numerics;
namespace Microsoft.DirectX
{
    public struct Vector3
    {
        public float X, Y, Z;
        public Vector3(float x, float y, float z) { X = x; Y = y; Z = z; }
        internal N.Vector3 V => new N.Vector3(X, Y, Z);
    }
    // Row vectors, left-handed, as Direct3D.
    public struct Matrix
    {
        public M Value;
        public static implicit operator Matrix(M value) => new Matrix { Value = value };
        public static Matrix Identity => M.Identity;
        public static Matrix Scaling(float x, float y, float z) => M.CreateScale(x, y, z);
        public static Matrix Translation(Vector3 v) => M.CreateTranslation(v.V);
        public static Matrix RotationYawPitchRoll(float yaw, float pitch, float roll) => M.CreateFromYawPitchRoll(yaw, pitch, roll);
        public static Matrix LookAtLH(Vector3 eye, Vector3 at, Vector3 up) => M.CreateLookAt(eye.V, 2 * eye.V - at.V, up.V);
        public static Matrix PerspectiveFovLH(float fov, float aspect, float near, float far) => M.CreateScale(1, 1, -1) * M.CreatePerspectiveFieldOfView(fov, aspect, near, far);
        public static Matrix operator *(Matrix a, Matrix b) => a.Value * b.Value;
    }
}
namespace Microsoft.DirectX.Direct3D
{
    public enum DeviceType { Hardware }
    public enum CreateFlags { SoftwareVertexProcessing }
    public enum SwapEffect { Discard }
    public enum VertexFormats { Position = 1, Normal = 2, Texture1 = 4 }
    public enum Usage { None, WriteOnly }
    public enum Pool { Default, Managed }
    public enum Format { Unknown }
    public enum Filter { Linear }
    public enum MeshFlags { Managed }
    public enum PrimitiveType { TriangleList }
    public enum ClearFlags { Target }
    public enum LightType { Point }
    public enum LockFlags { None }
    public class DeviceLostException : Exception { }
    public class PresentParameters { public bool Windowed; public SwapEffect SwapEffect; }
    public class Transforms { public Matrix View, Projection, World; }
    public class RenderStates { public Color Ambient; }
    public class Light { public LightType Type; public Vector3 Position; public Color Diffuse; public float Range, Attenuation0; public bool Enabled; }
    public class Sprite { }
    public struct IntersectInformation { public float Dist; }
    public class Resource
    {
        public void Dispose() { }
    }
    public class Device : Resource
    {
        public Transforms Transform = new Transforms();
        public RenderStates RenderState = new RenderStates();
        /// <summary>
        /// The slots start as null here, unlike Managed DirectX, where each slot of Lights already
        /// gives a light object whose fields can be set.
        /// </summary>
        public Light[] Lights = new Light[8];
        public VertexFormats VertexFormat;
        public event EventHandler DeviceLost, DeviceReset;
        public Device(int adapter, DeviceType type, Control window, CreateFlags flags, params PresentParameters[] present) { }
        public void Reset(params PresentParameters[] present)
        {
            DeviceLost?.Invoke(this, EventArgs.Empty);
            DeviceReset?.Invoke(this, EventArgs.Empty);
        }
        public void Clear(ClearFlags flags, Color color, float z, int stencil) { }
        public void BeginScene() { }
        public void EndScene() { }
        public void Present() { }
        public void SetTexture(int stage, Texture texture) { }
        public void SetStreamSource(int stream, VertexBuffer buffer, int offset) { }
        public void DrawPrimitives(PrimitiveType type, int start, int count) { }
    }
    public class VertexBuffer : Resource
    {
        public VertexBuffer(Type vertex, int count, Device device, Usage usage, VertexFormats format, Pool pool) { }
        public void SetData(object data, int offset, LockFlags flags) { }
    }
    public class Texture : Resource
    {
        internal Texture(string file) { File.ReadAllBytes(file); }
    }
    public static class TextureLoader
    {
        public static Texture FromFile(Device device, string file) => new Texture(file);
        /// <summary>
        /// Size, levels, format, pool, filters and colour key are ignored here, so no colour is
        /// made transparent, unlike Managed DirectX, which applies them.
        /// </summary>
        public static Texture FromFile(Device device, string file, int width, int height, int levels, Usage usage, Format format, Pool pool, Filter filter, Filter mipFilter, int colorKey) => FromFile(device, file);
    }
    public class Mesh : Resource
    {
        Mesh(string file) { File.ReadAllBytes(file); }
        public static Mesh FromFile(string file, MeshFlags flags, Device device) => new Mesh(file);
        public void DrawSubset(int subset) { }
    }
    public class Font : Resource
    {
        public Font(Device device, System.Drawing.Font font) { }
        /// <summary>
        /// Always returns 0, whereas Managed DirectX returns the height of the drawn text.
        /// </summary>
        public int DrawText(Sprite sprite, string text, int x, int y, Color color) => 0;
    }
    public static class Geometry
    {
        // Both sides; Dist counts lengths of the direction from the position.
        public static bool IntersectTri(Vector3 p0, Vector3 p1, Vector3 p2, Vector3 position, Vector3 direction, out IntersectInformation hit)
        {
            N.Vector3 e1 = p1.V - p0.V, e2 = p2.V - p0.V, s = position.V - p0.V;
            N.Vector3 p = N.Vector3.Cross(direction.V, e2), q = N.Vector3.Cross(s, e1);
            float d = N.Vector3.Dot(e1, p), u = N.Vector3.Dot(s, p) / d, v = N.Vector3.Dot(direction.V, q) / d;
            hit = new IntersectInformation { Dist = N.Vector3.Dot(e2, q) / d };
            return d != 0 && u >= 0 && v >= 0 && u + v <= 1 && hit.Dist >= 0;
        }
    }
}
