// Stand-in for UnityEngine's assets and scene parts, kept as data (no GPU, nothing drawn): textures with their pixels
// (PNG read and written by ImageConversion), render textures and Graphics.Blit as pixel copies, sprites, shaders by
// name with their property names, materials, meshes (normals, tangents and bounds worked out), renderers, lights,
// cameras, colliders, primitives, animation clips and override controllers, and asset bundles.
//
// An asset bundle file here is JSON (the real format can't be made by hand):
//   { "assets": [ { "name": "Crate", "type": "GameObject", "mesh": "Cube",
//                   "materials": [ { "name": "Wood", "shader": "Standard", "colors": { "_Color": [1, 0.5, 0.2, 1] },
//                                    "floats": { "_Glossiness": 0.4 }, "textures": { "_MainTex": "wood" }, "keywords": [] } ],
//                   "children": [ ...GameObjects... ] },
//                 { "name": "wood", "type": "Texture2D", "size": [4, 4], "color": [0.6, 0.4, 0.2, 1] },
//                 { "name": "woodIcon", "type": "Sprite", "texture": "wood" },
//                 { "name": "Swing", "type": "AnimationClip", "length": 0.8 } ] }
// A shader name Shader.Find does not know comes with the property names the material lists.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Newtonsoft.Json.Linq;
using UnityEngine.Rendering;

namespace UnityEngine
{
    /// <summary>
    /// Keeps Unity's textures, materials, meshes, scene components, animation controllers and asset
    /// bundles as plain in-memory data, so no GPU is involved and nothing is drawn. Textures hold a
    /// Color array with row 0 at the bottom, which Png flips when reading and writing. Blit and
    /// ReadPixels copy between these arrays through RenderTexture.active. Shaders come only from a
    /// fixed name table. LoadFromFile reads bundles as JSON, first making the Texture2D entries so
    /// that sprites and material textures can refer to them by name.
    /// </summary>
    public enum TextureFormat { Alpha8 = 1, RGB24 = 3, RGBA32 = 4, ARGB32 = 5 }
    public enum TextureWrapMode { Repeat, Clamp, Mirror, MirrorOnce }
    public enum FilterMode { Point, Bilinear, Trilinear }
    public enum RenderTextureFormat { ARGB32 = 0, Default = 7 }
    public enum RenderTextureReadWrite { Default, Linear, sRGB }
    public enum SpriteMeshType { FullRect, Tight }
    public enum MaterialGlobalIlluminationFlags { None = 0, RealtimeEmissive = 1, BakedEmissive = 2, EmissiveIsBlack = 4 }
    public enum LightType { Spot, Directional, Point, Area }
    public enum LightShadows { None, Hard, Soft }

    public class Texture : Object
    {
        internal int w, h;
        internal Color[] px = new Color[0];
        public virtual int width { get => w; set => w = value; }
        public virtual int height { get => h; set => h = value; }
        public TextureWrapMode wrapMode { get; set; }
        public FilterMode filterMode { get; set; } = FilterMode.Bilinear;
        public int anisoLevel { get; set; } = 1;
        internal void Alloc(int nw, int nh) { w = nw; h = nh; px = new Color[nw * nh]; }
        internal override void OnCloned(Object source) { px = (Color[])px.Clone(); }
    }

    public class Texture2D : Texture
    {
        readonly bool _linear;
        public TextureFormat format { get; private set; }
        public int mipmapCount { get; private set; }
        public bool isReadable { get; internal set; } = true;
        public bool isDataSRGB => !_linear;
        public Texture2D(int width, int height) : this(width, height, TextureFormat.RGBA32, true, false) { }
        public Texture2D(int width, int height, TextureFormat textureFormat, bool mipChain) : this(width, height, textureFormat, mipChain, false) { }
        public Texture2D(int width, int height, TextureFormat textureFormat, bool mipChain, bool linear)
        {
            Alloc(width, height);
            for (int i = 0; i < px.Length; i++) px[i] = new Color(1, 1, 1, 1);
            format = textureFormat; _linear = linear; mipmapCount = mipChain ? 1 + (int)Math.Log(Math.Max(1, Math.Max(width, height)), 2) : 1;
        }
        void Readable() { if (!isReadable) throw new UnityException("Texture '" + name + "' is not readable"); }
        /// <summary>
        /// Coordinates outside the texture are always clamped here, whatever wrapMode says, while
        /// Unity clamps or repeats them according to the wrap mode.
        /// </summary>
        public Color GetPixel(int x, int y) { Readable(); return px[Mathf.Clamp(y, 0, h - 1) * w + Mathf.Clamp(x, 0, w - 1)]; }
        public void SetPixel(int x, int y, Color c) { Readable(); if (x >= 0 && y >= 0 && x < w && y < h) px[y * w + x] = c; }
        public Color[] GetPixels() { Readable(); return (Color[])px.Clone(); }
        public void SetPixels(Color[] colors)
        {
            Readable();
            if (colors.Length != px.Length) throw new ArgumentException("Array size must be at least width*height");
            Array.Copy(colors, px, px.Length);
        }
        /// <summary>
        /// There is no GPU copy to update, so this does nothing, while Unity uploads the pixels
        /// here.
        /// </summary>
        public void Apply() { }
        /// <summary>
        /// Only the readability flag changes: no mipmaps are rebuilt and nothing is uploaded,
        /// unlike in Unity.
        /// </summary>
        public void Apply(bool updateMipmaps, bool makeNoLongerReadable = false) { if (makeNoLongerReadable) isReadable = false; }
        public bool Reinitialize(int width, int height) { Alloc(width, height); return true; }
        /// <summary>Copies a region of RenderTexture.active into this texture at (destX, destY).</summary>
        public void ReadPixels(Rect source, int destX, int destY, bool recalculateMipMaps = true)
        {
            // Unity reads from the screen when no RenderTexture is active; this stub throws
            // instead.
            var src = RenderTexture.active ?? throw new UnityException("ReadPixels needs an active RenderTexture here (no screen)");
            for (int y = 0; y < (int)source.height; y++)
                for (int x = 0; x < (int)source.width; x++)
                {
                    int sx = (int)source.x + x, sy = (int)source.y + y, dx = destX + x, dy = destY + y;
                    if (sx < src.w && sy < src.h && dx < w && dy < h) px[dy * w + dx] = src.px[sy * src.w + sx];
                }
        }
    }

    public class RenderTexture : Texture
    {
        public static RenderTexture active { get; set; }
        public int depth { get; }
        public bool released { get; private set; }
        public RenderTexture(int width, int height, int depth) { Alloc(width, height); this.depth = depth; }
        /// <summary>
        /// Each call makes a new texture, and the format and readWrite arguments are ignored, while
        /// Unity reuses textures from a pool and honours the format.
        /// </summary>
        public static RenderTexture GetTemporary(int width, int height, int depthBuffer = 0, RenderTextureFormat format = RenderTextureFormat.Default, RenderTextureReadWrite readWrite = RenderTextureReadWrite.Default)
            => new RenderTexture(width, height, depthBuffer);
        public static void ReleaseTemporary(RenderTexture t) { if (t != null) { t.released = true; t.px = new Color[0]; } }
        public void Release() => ReleaseTemporary(this);
    }

    public static class Graphics
    {
        /// <summary>Scales the source's pixels onto the target (nearest sample).</summary>
        public static void Blit(Texture source, RenderTexture dest)
        {
            // No shader runs here: each target pixel takes the nearest source pixel, without the
            // filtering Unity's blit applies.
            for (int y = 0; y < dest.h; y++)
                for (int x = 0; x < dest.w; x++)
                    dest.px[y * dest.w + x] = source.px[(y * source.h / dest.h) * source.w + x * source.w / dest.w];
        }
    }

    public class UnityException : Exception { public UnityException(string m) : base(m) { } }

    public sealed class Sprite : Object
    {
        public Texture2D texture { get; private set; }
        public Rect rect { get; private set; }
        public Rect textureRect => rect;
        public Vector2 pivot { get; private set; }
        public float pixelsPerUnit { get; private set; }
        public Vector4 border { get; private set; }
        public Bounds bounds => new Bounds(new Vector3((rect.width / 2 - pivot.x) / pixelsPerUnit, (rect.height / 2 - pivot.y) / pixelsPerUnit), new Vector3(rect.width / pixelsPerUnit, rect.height / pixelsPerUnit));
        public static Sprite Create(Texture2D texture, Rect rect, Vector2 pivot, float pixelsPerUnit = 100f, uint extrude = 0, SpriteMeshType meshType = SpriteMeshType.Tight, Vector4 border = default)
            => new Sprite { texture = texture, rect = rect, pivot = new Vector2(pivot.x * rect.width, pivot.y * rect.height), pixelsPerUnit = pixelsPerUnit, border = border };
    }

    public static class ImageConversion
    {
        /// <summary>Reads a PNG (8-bit grey, grey+alpha, RGB, RGBA or palette; not interlaced) into the texture.</summary>
        public static bool LoadImage(this Texture2D tex, byte[] data, bool markNonReadable = false)
        {
            if (!Png.Read(data, out int w, out int h, out var px)) return false;
            tex.w = w; tex.h = h; tex.px = px;
            tex.isReadable = !markNonReadable;
            return true;
        }
        public static bool LoadImage(this Texture2D tex, byte[] data) => LoadImage(tex, data, false);
        /// <summary>
        /// The output is always 8-bit RGBA, whatever the texture's format is.
        /// </summary>
        public static byte[] EncodeToPNG(this Texture2D tex) => Png.Write(tex.w, tex.h, tex.px);
    }

    // PNG rows run top-down, Unity's texture rows bottom-up.
    internal static class Png
    {
        static readonly byte[] Sig = { 137, 80, 78, 71, 13, 10, 26, 10 };

        public static bool Read(byte[] d, out int w, out int h, out Color[] px)
        {
            w = h = 0; px = null;
            if (d == null || d.Length < 8 || !d.Take(8).SequenceEqual(Sig)) return false;
            int depth = 0, type = 0, pos = 8;
            byte[] pal = null, trns = null;
            var idat = new MemoryStream();
            while (pos + 8 <= d.Length)
            {
                int len = BE(d, pos);
                string kind = System.Text.Encoding.ASCII.GetString(d, pos + 4, 4);
                int at = pos + 8;
                if (kind == "IHDR") { w = BE(d, at); h = BE(d, at + 4); depth = d[at + 8]; type = d[at + 9]; if (d[at + 12] != 0) return false; }
                else if (kind == "PLTE") pal = d.Skip(at).Take(len).ToArray();
                else if (kind == "tRNS") trns = d.Skip(at).Take(len).ToArray();
                else if (kind == "IDAT") idat.Write(d, at, len);
                else if (kind == "IEND") break;
                pos = at + len + 4;
            }
            int ch = type == 0 ? 1 : type == 2 ? 3 : type == 3 ? 1 : type == 4 ? 2 : type == 6 ? 4 : 0;
            if (depth != 8 || ch == 0 || w <= 0 || h <= 0) return false;
            byte[] raw;
            idat.Position = 2;  // zlib header
            using (var z = new DeflateStream(idat, CompressionMode.Decompress)) { var o = new MemoryStream(); z.CopyTo(o); raw = o.ToArray(); }
            int stride = w * ch;
            if (raw.Length < h * (stride + 1)) return false;
            var rows = new byte[h * stride];
            for (int y = 0; y < h; y++)
            {
                int f = raw[y * (stride + 1)];
                for (int x = 0; x < stride; x++)
                {
                    int v = raw[y * (stride + 1) + 1 + x];
                    int a = x >= ch ? rows[y * stride + x - ch] : 0, b = y > 0 ? rows[(y - 1) * stride + x] : 0;
                    int c = x >= ch && y > 0 ? rows[(y - 1) * stride + x - ch] : 0;
                    int pred = f == 1 ? a : f == 2 ? b : f == 3 ? (a + b) / 2 : f == 4 ? Paeth(a, b, c) : 0;
                    rows[y * stride + x] = (byte)(v + pred);
                }
            }
            px = new Color[w * h];
            for (int y = 0; y < h; y++)
                for (int x = 0; x < w; x++)
                {
                    int i = y * stride + x * ch;
                    byte r, g, b, a = 255;
                    if (type == 3) { int k = rows[i]; r = pal[k * 3]; g = pal[k * 3 + 1]; b = pal[k * 3 + 2]; if (trns != null && k < trns.Length) a = trns[k]; }
                    else if (ch <= 2) { r = g = b = rows[i]; if (ch == 2) a = rows[i + 1]; }
                    else { r = rows[i]; g = rows[i + 1]; b = rows[i + 2]; if (ch == 4) a = rows[i + 3]; }
                    px[(h - 1 - y) * w + x] = new Color32(r, g, b, a);
                }
            return true;
        }
        static int Paeth(int a, int b, int c)
        {
            int p = a + b - c, pa = Math.Abs(p - a), pb = Math.Abs(p - b), pc = Math.Abs(p - c);
            return pa <= pb && pa <= pc ? a : pb <= pc ? b : c;
        }
        static int BE(byte[] d, int i) => d[i] << 24 | d[i + 1] << 16 | d[i + 2] << 8 | d[i + 3];

        public static byte[] Write(int w, int h, Color[] px)
        {
            var raw = new MemoryStream();
            for (int y = h - 1; y >= 0; y--)
            {
                raw.WriteByte(0);
                for (int x = 0; x < w; x++) { Color32 c = px[y * w + x]; raw.Write(new[] { c.r, c.g, c.b, c.a }, 0, 4); }
            }
            var data = raw.ToArray();
            var z = new MemoryStream();
            z.WriteByte(0x78); z.WriteByte(0x9C);
            using (var def = new DeflateStream(z, CompressionMode.Compress, true)) def.Write(data, 0, data.Length);
            uint s1 = 1, s2 = 0;
            foreach (var b in data) { s1 = (s1 + b) % 65521; s2 = (s2 + s1) % 65521; }
            Put(z, (int)(s2 << 16 | s1));
            var o = new MemoryStream();
            o.Write(Sig, 0, 8);
            var hdr = new MemoryStream();
            Put(hdr, w); Put(hdr, h); hdr.Write(new byte[] { 8, 6, 0, 0, 0 }, 0, 5);
            Chunk(o, "IHDR", hdr.ToArray()); Chunk(o, "IDAT", z.ToArray()); Chunk(o, "IEND", new byte[0]);
            return o.ToArray();
        }
        static void Put(Stream s, int v) { s.WriteByte((byte)(v >> 24)); s.WriteByte((byte)(v >> 16)); s.WriteByte((byte)(v >> 8)); s.WriteByte((byte)v); }
        static void Chunk(Stream o, string kind, byte[] data)
        {
            var body = System.Text.Encoding.ASCII.GetBytes(kind).Concat(data).ToArray();
            Put(o, data.Length); o.Write(body, 0, body.Length);
            uint crc = 0xFFFFFFFF;
            foreach (var b in body) { crc ^= b; for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? 0xEDB88320 ^ crc >> 1 : crc >> 1; }
            Put(o, (int)~crc);
        }
    }

    public sealed class Shader : Object
    {
        static readonly Dictionary<string, string> Known = new Dictionary<string, string>
        {
            ["Universal Render Pipeline/Lit"] = "_BaseMap _BaseColor _Cutoff _Smoothness _Metallic _MetallicGlossMap _SpecColor _BumpMap _BumpScale _OcclusionMap _EmissionColor _EmissionMap _Surface _Cull",
            ["Universal Render Pipeline/Unlit"] = "_BaseMap _BaseColor _Cutoff",
            ["Universal Render Pipeline/Simple Lit"] = "_BaseMap _BaseColor _SpecColor _BumpMap _EmissionColor",
            ["Sprites/Default"] = "_MainTex _Color",
            ["UI/Default"] = "_MainTex _Color",
            ["TextMeshPro/Distance Field"] = "_MainTex _FaceColor _OutlineColor",
        };
        static readonly Dictionary<string, Shader> Loaded = new Dictionary<string, Shader>();
        internal HashSet<string> props = new HashSet<string>();
        public bool isSupported { get; internal set; } = true;
        /// <summary>A shader the game ships (the URP set, UI, sprites, text), or null.</summary>
        public static Shader Find(string name)
        {
            // Only the names in Known are found, while Unity finds any shader included in the
            // build.
            if (!Known.TryGetValue(name, out var p)) return null;
            if (!Loaded.TryGetValue(name, out var s) || !s) Loaded[name] = s = new Shader { name = name, props = new HashSet<string>(p.Split(' ')) };
            return s;
        }
        // A shader a bundle brings that the game does not have.
        internal static Shader Foreign(string name, IEnumerable<string> props)
            => Find(name) ?? new Shader { name = name, props = new HashSet<string>(props), isSupported = false };
    }

    public class Material : Object
    {
        Dictionary<string, Color> _colors = new Dictionary<string, Color>();
        Dictionary<string, float> _floats = new Dictionary<string, float>();
        Dictionary<string, Texture> _textures = new Dictionary<string, Texture>();
        HashSet<string> _keywords = new HashSet<string>();
        public Material(Shader shader) { this.shader = shader; }
        public Material(Material source)
        {
            shader = source.shader; name = source.name;
            _colors = new Dictionary<string, Color>(source._colors); _floats = new Dictionary<string, float>(source._floats);
            _textures = new Dictionary<string, Texture>(source._textures); _keywords = new HashSet<string>(source._keywords);
            globalIlluminationFlags = source.globalIlluminationFlags; renderQueue = source.renderQueue;
        }
        internal override void OnCloned(Object s) => CopyLists((Material)s);
        void CopyLists(Material s)
        {
            _colors = new Dictionary<string, Color>(s._colors); _floats = new Dictionary<string, float>(s._floats);
            _textures = new Dictionary<string, Texture>(s._textures); _keywords = new HashSet<string>(s._keywords);
        }
        public Shader shader { get; set; }
        public MaterialGlobalIlluminationFlags globalIlluminationFlags { get; set; } = MaterialGlobalIlluminationFlags.EmissiveIsBlack;
        public int renderQueue { get; set; } = 2000;
        string MainColor => HasProperty("_BaseColor") ? "_BaseColor" : "_Color";
        string MainTex => HasProperty("_BaseMap") ? "_BaseMap" : "_MainTex";
        public Color color { get => GetColor(MainColor); set => SetColor(MainColor, value); }
        public Texture mainTexture { get => GetTexture(MainTex); set => SetTexture(MainTex, value); }
        public bool HasProperty(string n) => shader != null && shader.props.Contains(n);
        public Color GetColor(string n) => _colors.TryGetValue(n, out var c) ? c : n == "_BaseColor" || n == "_Color" ? Color.white : default;
        public void SetColor(string n, Color c) => _colors[n] = c;
        public float GetFloat(string n) => _floats.TryGetValue(n, out var f) ? f : 0f;
        public void SetFloat(string n, float f) => _floats[n] = f;
        public Texture GetTexture(string n) => _textures.TryGetValue(n, out var t) ? t : null;
        public void SetTexture(string n, Texture t) => _textures[n] = t;
        public void EnableKeyword(string k) => _keywords.Add(k);
        public void DisableKeyword(string k) => _keywords.Remove(k);
        public bool IsKeywordEnabled(string k) => _keywords.Contains(k);
        public string[] shaderKeywords { get => _keywords.ToArray(); set => _keywords = new HashSet<string>(value); }
    }

    public sealed class Mesh : Object
    {
        List<Vector3> _v = new List<Vector3>(), _n = new List<Vector3>();
        List<Vector2> _uv = new List<Vector2>();
        List<List<int>> _subs = new List<List<int>> { new List<int>() };
        internal override void OnCloned(Object s)
        {
            _v = new List<Vector3>(_v); _n = new List<Vector3>(_n); _uv = new List<Vector2>(_uv);
            _subs = _subs.Select(l => new List<int>(l)).ToList();
        }
        public IndexFormat indexFormat { get; set; }
        public Bounds bounds { get; set; }
        public Vector4[] tangents { get; set; } = new Vector4[0];
        public int vertexCount => _v.Count;
        public Vector3[] vertices { get => _v.ToArray(); set => _v = value.ToList(); }
        public Vector3[] normals { get => _n.ToArray(); set => _n = value.ToList(); }
        public Vector2[] uv { get => _uv.ToArray(); set => _uv = value.ToList(); }
        public int[] triangles { get => _subs.SelectMany(s => s).ToArray(); set { _subs = new List<List<int>> { value.ToList() }; RecalculateBounds(); } }
        public int subMeshCount
        {
            get => _subs.Count;
            set { while (_subs.Count < value) _subs.Add(new List<int>()); if (_subs.Count > value) _subs.RemoveRange(value, _subs.Count - value); }
        }
        public void Clear() { _v.Clear(); _n.Clear(); _uv.Clear(); _subs = new List<List<int>> { new List<int>() }; }
        public void SetVertices(List<Vector3> v) { _v = v.ToList(); RecalculateBounds(); }
        public void SetNormals(List<Vector3> n) => _n = n.ToList();
        /// <summary>
        /// UV channels other than 0 are dropped without a message, while Unity keeps up to eight
        /// channels.
        /// </summary>
        public void SetUVs(int channel, List<Vector2> uvs) { if (channel == 0) _uv = uvs.ToList(); }
        public void SetTriangles(List<int> t, int submesh) => SetTriangles(t.ToArray(), submesh);
        public void SetTriangles(int[] t, int submesh)
        {
            if (submesh >= _subs.Count) throw new IndexOutOfRangeException("submesh");
            if (indexFormat == IndexFormat.UInt16 && _v.Count > 65535) throw new ArgumentException("Mesh has more than 65535 vertices; use IndexFormat.UInt32");
            if (t.Any(i => i < 0 || i >= _v.Count)) throw new ArgumentException("triangle index out of bounds");
            _subs[submesh] = t.ToList();
        }
        public int[] GetTriangles(int submesh) => _subs[submesh].ToArray();
        public void RecalculateBounds()
        {
            if (_v.Count == 0) { bounds = default; return; }
            var b = new Bounds(_v[0], Vector3.zero);
            foreach (var p in _v) b.Encapsulate(p);
            bounds = b;
        }
        public void RecalculateNormals()
        {
            var n = new Vector3[_v.Count];
            foreach (var s in _subs)
                for (int i = 0; i + 2 < s.Count; i += 3)
                {
                    var f = Vector3.Cross(_v[s[i + 1]] - _v[s[i]], _v[s[i + 2]] - _v[s[i]]);
                    n[s[i]] += f; n[s[i + 1]] += f; n[s[i + 2]] += f;
                }
            _n = n.Select(x => x.normalized).ToList();
        }
        public void RecalculateTangents()
        {
            var t = new Vector3[_v.Count];
            if (_uv.Count == _v.Count)
                foreach (var s in _subs)
                    for (int i = 0; i + 2 < s.Count; i += 3)
                    {
                        int a = s[i], b = s[i + 1], c = s[i + 2];
                        Vector3 e1 = _v[b] - _v[a], e2 = _v[c] - _v[a];
                        Vector2 d1 = _uv[b] - _uv[a], d2 = _uv[c] - _uv[a];
                        float r = d1.x * d2.y - d2.x * d1.y;
                        if (Math.Abs(r) < 1e-12f) continue;
                        var dir = (e1 * d2.y - e2 * d1.y) / r;
                        t[a] += dir; t[b] += dir; t[c] += dir;
                    }
            // The w component is always 1, while Unity sets it to +1 or -1 to mark the bitangent's
            // handedness. Vertices with no usable UV triangle get a zero tangent.
            tangents = t.Select(x => { var k = x.normalized; return new Vector4(k.x, k.y, k.z, 1f); }).ToArray();
        }
    }

    public sealed class MeshFilter : Component
    {
        public Mesh sharedMesh { get; set; }
        /// <summary>
        /// Unlike Unity, which gives the filter its own copy of the mesh the first time mesh is
        /// read, this returns the shared mesh itself, so edits reach every user of that mesh.
        /// </summary>
        public Mesh mesh { get => sharedMesh; set => sharedMesh = value; }
    }

    public class Renderer : Component
    {
        Material[] _mats = new Material[0];
        public bool enabled { get; set; } = true;
        public Material[] sharedMaterials { get => (Material[])_mats.Clone(); set => _mats = (Material[])(value ?? new Material[0]).Clone(); }
        public Material sharedMaterial { get => _mats.FirstOrDefault(); set => _mats = new[] { value }; }
        // material/materials hand out this renderer's own copies, made on first use as in Unity
        bool _own;
        public Material[] materials
        {
            get { if (!_own) { _own = true; _mats = _mats.Select(m => m == null ? null : new Material(m) { name = m.name + " (Instance)" }).ToArray(); } return sharedMaterials; }
            set { _own = true; sharedMaterials = value; }
        }
        public Material material { get => materials.FirstOrDefault(); set { _own = true; sharedMaterial = value; } }
        public Bounds bounds
        {
            get
            {
                var m = GetComponent<MeshFilter>()?.sharedMesh ?? (this as SkinnedMeshRenderer)?.sharedMesh;
                // The mesh box is scaled but not rotated, so a rotated object gets a smaller box
                // than the world-axis box Unity returns.
                return m == null ? new Bounds(transform.position, Vector3.zero) : new Bounds(transform.TransformPoint(m.bounds.center), Vector3.Scale(m.bounds.size, transform.lossyScale));
            }
        }
        internal override void OnCloned(Object s) { _mats = (Material[])_mats.Clone(); }
    }
    public class MeshRenderer : Renderer { }
    public class SkinnedMeshRenderer : Renderer
    {
        public Mesh sharedMesh { get; set; }
        public Transform rootBone { get; set; }
        public Transform[] bones { get; set; } = new Transform[0];
    }

    public sealed class Light : Behaviour
    {
        public LightType type { get; set; } = LightType.Point;
        public Color color { get; set; } = Color.white;
        public float intensity { get; set; } = 1f;
        public float range { get; set; } = 10f;
        public float spotAngle { get; set; } = 30f;
        public LightShadows shadows { get; set; } = LightShadows.None;
    }

    public sealed class Camera : Behaviour
    {
        public static Camera main => Object.FindObjectsOfType<Camera>().FirstOrDefault(c => c.CompareTag("MainCamera"));
        public float fieldOfView { get; set; } = 60f;
        public bool orthographic { get; set; }
        public float orthographicSize { get; set; } = 5f;
        public Color backgroundColor { get; set; }
    }

    public class Collider : Component { public bool enabled { get; set; } = true; public bool isTrigger { get; set; } }
    public sealed class BoxCollider : Collider { public Vector3 center { get; set; } public Vector3 size { get; set; } = Vector3.one; }
    public sealed class SphereCollider : Collider { public Vector3 center { get; set; } public float radius { get; set; } = 0.5f; }
    public sealed class CapsuleCollider : Collider { public Vector3 center { get; set; } public float radius { get; set; } = 0.5f; public float height { get; set; } = 2f; }
    public sealed class MeshCollider : Collider { public Mesh sharedMesh { get; set; } }

    // Unity's built-in primitive meshes, in their usual sizes (cube and sphere 1, cylinder and capsule 2 high).
    internal static class Primitives
    {
        /// <summary>
        /// These meshes have only 12 sides around and no UVs, and their vertices are shared between
        /// faces, so normals are smoothed across the cube's edges; Unity's primitives carry UVs and
        /// have hard edges on the cube.
        /// </summary>
        public static Mesh Mesh(PrimitiveType t)
        {
            var m = new Mesh { name = t.ToString() };
            if (t == PrimitiveType.Cube)
            {
                var v = new List<Vector3>();
                for (int i = 0; i < 8; i++) v.Add(new Vector3((i & 1) - 0.5f, ((i >> 1) & 1) - 0.5f, ((i >> 2) & 1) - 0.5f));
                m.SetVertices(v);
                m.triangles = new[] { 0, 2, 1, 1, 2, 3, 4, 5, 6, 5, 7, 6, 0, 1, 4, 1, 5, 4, 2, 6, 3, 3, 6, 7, 0, 4, 2, 2, 4, 6, 1, 3, 5, 3, 7, 5 };
            }
            else if (t == PrimitiveType.Plane || t == PrimitiveType.Quad)
            {
                float s = t == PrimitiveType.Plane ? 5f : 0.5f;
                m.SetVertices(t == PrimitiveType.Plane
                    ? new List<Vector3> { new Vector3(-s, 0, -s), new Vector3(s, 0, -s), new Vector3(-s, 0, s), new Vector3(s, 0, s) }
                    : new List<Vector3> { new Vector3(-s, -s, 0), new Vector3(s, -s, 0), new Vector3(-s, s, 0), new Vector3(s, s, 0) });
                m.triangles = new[] { 0, 2, 1, 2, 3, 1 };
            }
            else
            {
                var profile = new List<Vector2>();
                if (t == PrimitiveType.Cylinder) profile.AddRange(new[] { new Vector2(0, -1), new Vector2(0.5f, -1), new Vector2(0.5f, 1), new Vector2(0, 1) });
                else
                    for (int i = 0; i <= 6; i++)
                    {
                        float a = Mathf.PI * i / 6f, y = -0.5f * Mathf.Cos(a);
                        profile.Add(new Vector2(0.5f * Mathf.Sin(a), t == PrimitiveType.Sphere ? y : y + (i <= 3 ? -0.5f : 0.5f)));
                        if (t == PrimitiveType.Capsule && i == 3) profile.Add(new Vector2(0.5f, 0.5f));
                    }
                var v = new List<Vector3>();
                var tri = new List<int>();
                const int seg = 12;
                for (int p = 0; p < profile.Count; p++)
                    for (int s = 0; s < seg; s++)
                    {
                        float a = 2 * Mathf.PI * s / seg;
                        v.Add(new Vector3(profile[p].x * Mathf.Cos(a), profile[p].y, profile[p].x * Mathf.Sin(a)));
                        if (p == 0) continue;
                        int a0 = (p - 1) * seg + s, a1 = (p - 1) * seg + (s + 1) % seg, b0 = p * seg + s, b1 = p * seg + (s + 1) % seg;
                        tri.AddRange(new[] { a0, b0, a1, a1, b0, b1 });
                    }
                m.SetVertices(v);
                m.triangles = tri.ToArray();
            }
            m.RecalculateNormals();
            m.RecalculateBounds();
            return m;
        }
    }

    public class Motion : Object { }
    public class AnimationClip : Motion
    {
        public float length { get; set; }
        public float frameRate { get; set; } = 60f;
        public bool legacy { get; set; }
    }

    public class RuntimeAnimatorController : Object
    {
        internal List<AnimationClip> clips = new List<AnimationClip>();
        public virtual AnimationClip[] animationClips => clips.ToArray();
    }

    public class AnimatorOverrideController : RuntimeAnimatorController
    {
        RuntimeAnimatorController _base;
        Dictionary<AnimationClip, AnimationClip> _over = new Dictionary<AnimationClip, AnimationClip>();
        public AnimatorOverrideController() { }
        public AnimatorOverrideController(RuntimeAnimatorController controller) { runtimeAnimatorController = controller; }
        internal override void OnCloned(Object s) { _over = new Dictionary<AnimationClip, AnimationClip>(_over); }
        public RuntimeAnimatorController runtimeAnimatorController
        {
            get => _base;
            set { _base = value; _over.Clear(); }
        }
        IEnumerable<AnimationClip> Originals => _base == null ? Enumerable.Empty<AnimationClip>() : _base.animationClips;
        public override AnimationClip[] animationClips => Originals.Select(c => this[c] ?? c).ToArray();
        public int overridesCount => Originals.Count();
        public AnimationClip this[AnimationClip original]
        {
            get => original != null && _over.TryGetValue(original, out var c) ? c : null;
            set { if (Originals.Contains(original)) _over[original] = value; }
        }
        public AnimationClip this[string name]
        {
            get => this[Originals.FirstOrDefault(c => c.name == name)];
            set => this[Originals.FirstOrDefault(c => c.name == name)] = value;
        }
        public void GetOverrides(List<KeyValuePair<AnimationClip, AnimationClip>> overrides)
        {
            overrides.Clear();
            overrides.AddRange(Originals.Select(c => new KeyValuePair<AnimationClip, AnimationClip>(c, this[c])));
        }
        public void ApplyOverrides(IList<KeyValuePair<AnimationClip, AnimationClip>> overrides)
        {
            foreach (var kv in overrides) this[kv.Key] = kv.Value;
        }
    }

    public sealed class AssetBundle : Object
    {
        static readonly List<AssetBundle> Open = new List<AssetBundle>();
        readonly List<Object> _assets = new List<Object>();

        public static IEnumerable<AssetBundle> GetAllLoadedAssetBundles() => Open.Where(b => b).ToList();

        /// <summary>Reads a bundle file (the JSON form above); null, with an error logged, if it can't.</summary>
        public static AssetBundle LoadFromFile(string path)
        {
            var name = Path.GetFileName(path).ToLowerInvariant();
            // Bundles count as the same here when their lowercased file names match, while Unity
            // compares the bundles' contents and ignores the file names.
            if (Open.Any(b => b && b.name == name))
            { Debug.LogError("The AssetBundle '" + path + "' can't be loaded because another AssetBundle with the same files is already loaded."); return null; }
            JObject doc;
            try { doc = JObject.Parse(File.ReadAllText(path)); }
            catch (Exception) { Debug.LogError("Unable to read header from archive file: " + path); return null; }
            var bundle = new AssetBundle { name = name };
            var texts = new Dictionary<string, Texture2D>(StringComparer.OrdinalIgnoreCase);
            foreach (JObject a in doc["assets"] ?? new JArray())
            {
                string n = (string)a["name"], type = (string)a["type"];
                if (type == "Texture2D")
                {
                    var size = (JArray)a["size"] ?? new JArray(2, 2);
                    var t = new Texture2D((int)size[0], (int)size[1]) { name = n };
                    var c = Col(a["color"]);
                    t.SetPixels(Enumerable.Repeat(c, t.w * t.h).ToArray());
                    texts[n] = t;
                    bundle._assets.Add(t);
                }
            }
            foreach (JObject a in doc["assets"] ?? new JArray())
            {
                string n = (string)a["name"], type = (string)a["type"];
                if (type == "Sprite" && texts.TryGetValue((string)a["texture"] ?? "", out var tex))
                {
                    var sp = Sprite.Create(tex, new Rect(0, 0, tex.w, tex.h), new Vector2(0.5f, 0.5f), 100f);
                    sp.name = n;
                    bundle._assets.Add(sp);
                }
                else if (type == "AnimationClip") bundle._assets.Add(new AnimationClip { name = n, length = (float?)a["length"] ?? 1f });
                else if (type == "GameObject") bundle._assets.Add(StandIn.Asset(Build(a, texts)));
            }
            Open.Add(bundle);
            return bundle;
        }
        static Color Col(JToken t) => t is JArray c ? new Color((float)c[0], (float)c[1], (float)c[2], c.Count > 3 ? (float)c[3] : 1f) : Color.white;
        static GameObject Build(JObject a, Dictionary<string, Texture2D> texts)
        {
            var go = new GameObject((string)a["name"]);
            if (a["mesh"] != null && Enum.TryParse((string)a["mesh"], out PrimitiveType p))
            {
                go.AddComponent<MeshFilter>().sharedMesh = Primitives.Mesh(p);
                go.AddComponent<MeshRenderer>().sharedMaterials = ((JArray)a["materials"] ?? new JArray()).Select(m => Mat((JObject)m, texts)).ToArray();
            }
            foreach (JObject c in (JArray)a["children"] ?? new JArray()) Build(c, texts).transform.SetParent(go.transform, false);
            return go;
        }
        static Material Mat(JObject m, Dictionary<string, Texture2D> texts)
        {
            var colors = (JObject)m["colors"] ?? new JObject();
            var floats = (JObject)m["floats"] ?? new JObject();
            var textures = (JObject)m["textures"] ?? new JObject();
            var names = colors.Properties().Concat(floats.Properties()).Concat(textures.Properties()).Select(x => x.Name);
            var mat = new Material(Shader.Foreign((string)m["shader"] ?? "Standard", names)) { name = (string)m["name"] ?? "Material" };
            foreach (var c in colors.Properties()) mat.SetColor(c.Name, Col(c.Value));
            foreach (var f in floats.Properties()) mat.SetFloat(f.Name, (float)f.Value);
            foreach (var t in textures.Properties()) mat.SetTexture(t.Name, texts.TryGetValue((string)t.Value, out var tx) ? tx : null);
            foreach (var k in (JArray)m["keywords"] ?? new JArray()) mat.EnableKeyword((string)k);
            return mat;
        }

        static string Ext(Object o) => o is GameObject ? ".prefab" : o is Texture2D || o is Sprite ? ".png" : o is AnimationClip ? ".anim" : ".asset";
        /// <summary>
        /// The names are built from each asset's name plus an extension chosen by its type, not
        /// from the asset paths a real bundle holds.
        /// </summary>
        public string[] GetAllAssetNames() => _assets.Select(a => "assets/" + a.name.ToLowerInvariant() + Ext(a)).Distinct().ToArray();
        public T LoadAsset<T>(string name) where T : Object => (T)LoadAsset(name, typeof(T));
        public Object LoadAsset(string name, Type type)
        {
            string key = Path.GetFileNameWithoutExtension(name ?? "");
            return _assets.FirstOrDefault(a => type.IsInstanceOfType(a) && string.Equals(a.name, key, StringComparison.OrdinalIgnoreCase));
        }
        public T[] LoadAllAssets<T>() where T : Object => _assets.OfType<T>().ToArray();
        public void Unload(bool unloadAllLoadedObjects)
        {
            Open.Remove(this);
            if (unloadAllLoadedObjects) foreach (var a in _assets) DestroyImmediate(a);
            DestroyImmediate(this);
        }
    }
}

namespace UnityEngine.Rendering
{
    public enum IndexFormat { UInt16, UInt32 }
}
