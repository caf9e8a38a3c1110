/*
 * Loads PNG files into textures cached by relative path and wraps them as sprites. It also makes
 * tinted sprite copies by blitting through a temporary RenderTexture and reading the pixels back.
 * Texture is the single loader that Sprite builds on, and the cache hands out shared objects.
 * Recolor needs ReadableCopy because a sprite's texture may not be CPU-readable. SavePng writes
 * any texture to disk.
 */
using System.Collections.Generic;
using System.IO;
using UnityEngine;

namespace AGDKit
{
    /// <summary>Loads textures and sprites from PNG files, caching each texture by its relative path.
    /// Use the <see cref="Texture(string,bool)"/> function to grab the asset using the relative path. </summary>
    public static class Art
    {
        /// <summary>
        /// Keyed by the relative string exactly as passed; the linear flag is not part of the key,
        /// so the first load decides it for that path.
        /// </summary>
        static readonly Dictionary<string, Texture2D> _tex = new Dictionary<string, Texture2D>();

        public static Texture2D Texture(string relative, bool linear = false)
        {
            Texture2D t;
            // The null check also forces a reload of a cached texture that has been destroyed,
            // since Unity reports destroyed objects as null.
            if (_tex.TryGetValue(relative, out t) && t != null) return t;
            var path = Kit.Asset(relative);
            if (!File.Exists(path)) { Kit.Warn("missing texture " + path); return null; }
            // The 2x2 size is a placeholder; LoadImage resizes to the PNG's dimensions, and
            // passing false keeps the texture readable.
            t = new Texture2D(2, 2, TextureFormat.RGBA32, true, linear);
            ImageConversion.LoadImage(t, File.ReadAllBytes(path), false);
            t.name = Path.GetFileNameWithoutExtension(path);
            t.wrapMode = TextureWrapMode.Repeat;
            t.filterMode = FilterMode.Trilinear;
            t.anisoLevel = 4;
            _tex[relative] = t;
            return t;
        }

        /// <summary>Loads a PNG as a <see cref="Sprite"/>.
        /// E.g. <code>Art.Sprite("Assets/STILL_ON_VACATION.png")</code> -> The image located here.</summary>
        public static Sprite Sprite(string relative, float pixelsPerUnit = 50f)
        {
            var t = Texture(relative, false);
            if (t == null) return null;
            // This changes the shared cached texture, so later Texture calls for the same path
            // also get Clamp.
            t.wrapMode = TextureWrapMode.Clamp;
            // Uses the whole texture with a centred pivot; at the default 50 pixels per unit, a
            // 100-pixel-wide image is 2 units wide.
            var s = UnityEngine.Sprite.Create(t, new Rect(0, 0, t.width, t.height), new Vector2(0.5f, 0.5f), pixelsPerUnit);
            s.name = t.name;
            return s;
        }

        /// <summary>Copies a sprite's region of its texture into a new readable Texture2D.
        /// E.g. <code>Art.ReadableCopy(src.Sprite)</code></summary>
        public static Texture2D ReadableCopy(Sprite src)
        {
            Rect r;
            // textureRect can throw for some packed sprites, so the sprite's rect is used instead.
            try { r = src.textureRect; } catch { r = src.rect; }
            var tex = src.texture;
            var rt = RenderTexture.GetTemporary(tex.width, tex.height, 0, RenderTextureFormat.ARGB32, RenderTextureReadWrite.sRGB);
            Graphics.Blit(tex, rt);
            // The active target is saved and restored because ReadPixels reads from whatever
            // RenderTexture is active.
            var prev = RenderTexture.active;
            RenderTexture.active = rt;
            int rw = Mathf.RoundToInt(r.width), rh = Mathf.RoundToInt(r.height);
            var t = new Texture2D(rw, rh, TextureFormat.RGBA32, false);
            t.ReadPixels(new Rect(r.x, r.y, rw, rh), 0, 0);
            t.Apply();
            RenderTexture.active = prev;
            RenderTexture.ReleaseTemporary(rt);
            return t;
        }

        /// <summary>Creates a tinted, readable copy of a sprite.
        /// E.g. <code>Art.Recolor(source.Icon, new Color(0.8f, 0.8f, 0.8f), "[MainRow] Image") </code>-> Game icons tinted</summary>
        public static Sprite Recolor(Sprite src, Color tint, string name)
        {
            if (src == null) return null;
            var t = ReadableCopy(src);
            var px = t.GetPixels();
            for (int i = 0; i < px.Length; i++)
            {
                var c = px[i];
                // Blends brightest channel and average. For c=(1,0.5,0): 1*0.6 + 0.5*0.4 = 0.8, so
                // the target is tint*1.08, and the result moves 70% of the way toward it.
                float lum = Mathf.Max(c.r, Mathf.Max(c.g, c.b)) * 0.6f + ((c.r + c.g + c.b) / 3f) * 0.4f;
                var nc = Color.Lerp(c, new Color(tint.r * lum * 1.35f, tint.g * lum * 1.35f, tint.b * lum * 1.35f), 0.7f);
                // Alpha is kept so transparent edges stay transparent.
                nc.a = c.a;
                px[i] = nc;
            }
            t.SetPixels(px);
            t.Apply();
            t.name = name;
            // Reuses the source's pixels per unit so the copy appears at the same world size.
            var spr = UnityEngine.Sprite.Create(t, new Rect(0, 0, t.width, t.height), new Vector2(0.5f, 0.5f), src.pixelsPerUnit);
            spr.name = name;
            return spr;
        }

        public static void SavePng(Texture2D t, string path)
        {
            // Creates the folder first so the write cannot fail on a missing directory.
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, ImageConversion.EncodeToPNG(t));
        }
    }
}
