/*
 * Loads AssetBundles from the mod's assets folder, caches them by relative path and hands out
 * BundleRef wrappers that return null with a warning instead of throwing when a bundle or asset is
 * missing. Load prefers a bundle Unity already has open under the same file name and records the
 * ones it opened itself, so the shutdown step registered through Kit unloads only those. Prefab
 * clones a bundled object under Kit.Templates and passes every renderer material through
 * FixMaterial, which rebuilds unusable or legacy-shader materials as URP Lit copies.
 */
using System.Collections.Generic;
using System.IO;
using UnityEngine;

namespace AGDKit
{
    /// <summary>
    /// Loads AssetBundles shipped in the mod package — the normal route for 3D models, textures
    /// and anything else the mod brings along.
    ///
    /// Relative paths are inside <c>assets/</c>.
    /// </summary>
    public static class Bundles
    {
        /// <summary>
        /// Loads (and caches) a bundle by path relative to the mod's <c>assets/</c> folder.
        /// Returns a ref whose calls no-op with a warning if the file can't be loaded,
        /// so a broken bundle can't take the mod down.
        /// </summary>
        public static BundleRef Load(string relative)
        {
            // A cached entry is reused only while it is non-null; a bundle Unity has since
            // destroyed compares equal to null, so it falls through to the load path again.
            if (!_loaded.TryGetValue(relative, out var bundle) || bundle == null)
            {
                var path = Kit.Asset(relative);
                if (!File.Exists(path))
                {
                    Kit.Warn($"missing bundle {path}");
                    // Failures are not cached, so a missing file is checked and warned about again
                    // on every call.
                    return new BundleRef(null);
                }
                // AssetBundle names are globally unique; reloading another mod's file with the same
                // name throws, so prefer an existing instance
                var want = Path.GetFileName(path).ToLowerInvariant();
                // The match uses the lowercased file name; for example "Props/Chairs.Bundle" is
                // compared as "chairs.bundle".
                bundle = null;
                foreach (var b in AssetBundle.GetAllLoadedAssetBundles())
                    if (b.name == want) { bundle = b; break; }
                if (bundle == null)
                {
                    bundle = AssetBundle.LoadFromFile(path);
                    // Only bundles opened here are added to _owned, so a bundle found already
                    // loaded is never unloaded by this mod's shutdown.
                    if (bundle != null) _owned.Add(bundle);
                }
                if (bundle == null)
                {
                    Kit.Warn($"could not load bundle {path} (built with a different Unity version?)");
                    return new BundleRef(null);
                }
                // The shutdown action is registered only while the cache is empty, so it is added
                // once; after it clears the cache, the next successful load registers it again.
                if (_loaded.Count == 0)
                    Kit.OnShutdown(() =>
                    {
                        // Unload(false) drops the bundle but keeps assets already loaded from it,
                        // so instantiated prefabs keep their meshes and textures.
                        foreach (var b in _loaded.Values) if (b != null && _owned.Contains(b)) b.Unload(false);
                        _loaded.Clear();
                        _owned.Clear();
                    });
                _loaded[relative] = bundle;
            }
            return new BundleRef(bundle);
        }

        private static readonly Dictionary<string, AssetBundle> _loaded = new Dictionary<string, AssetBundle>();
        private static readonly HashSet<AssetBundle> _owned = new HashSet<AssetBundle>();
    }

    /// <summary>Wrapper returned by <see cref="Bundles.Load"/>.</summary>
    public class BundleRef
    {
        /// <summary>
        /// Null when the load failed; every accessor checks this and returns null.
        /// </summary>
        public readonly AssetBundle Bundle;

        public BundleRef(AssetBundle b) { Bundle = b; }

        /// <summary>Load an asset by name, or null.</summary>
        public T Asset<T>(string name) where T : Object
        {
            if (Bundle == null) return null;
            var a = Bundle.LoadAsset<T>(name);
            if (a == null)
                Kit.Warn($"bundle {Bundle.name} has no {typeof(T).Name} '{name}'. Contains: {string.Join(", ", Bundle.GetAllAssetNames())}");
            return a;
        }

        /// <summary>Instantiate a bundled prefab, keep it for the mod's lifetime.</summary>
        public GameObject Prefab(string name)
        {
            var src = Asset<GameObject>(name);
            if (src == null) return null;
            // Parenting under the inactive Templates object keeps the clone from rendering or
            // running, and it is destroyed along with Kit's host on shutdown.
            var go = Object.Instantiate(src, Kit.Templates);
            // Replaces the "(Clone)" suffix Instantiate adds, so the template carries the
            // requested name.
            go.name = name;
            // bundled materials may use shaders the game's pipeline can't render; those are
            // mapped to plain Lit with a tinted/textured base. Their own shaders are kept
            // only if they're actually available.
            foreach (var r in go.GetComponentsInChildren<Renderer>(true))
            {
                // sharedMaterials hands back an array copy, so the edited array must be assigned
                // back for the swaps to take effect.
                var mats = r.sharedMaterials;
                for (int i = 0; i < mats.Length; i++) mats[i] = FixMaterial(mats[i]);
                r.sharedMaterials = mats;
            }
            return go;
        }

        /// <summary>Swap an imported material's incompatible Unity shader for the closest pipeline-valid one.</summary>
        public static Material FixMaterial(Material m)
        {
            if (m == null || m.shader == null) return m;
            // The bundle's shader reference is looked up again by name in the running game; a null
            // result means the game has no shader of that name.
            var found = Shader.Find(m.shader.name);
            // Built-in pipeline shader families are always converted, even when a shader of that
            // name exists.
            var legacy = m.shader.name == "Standard" || m.shader.name.StartsWith("Standard (")
                         || m.shader.name.StartsWith("Legacy Shaders/")
                         || m.shader.name.StartsWith("Mobile/") || m.shader.name.StartsWith("Autodesk");
            // Non-legacy shaders that exist and are supported are kept, rebound to the game's
            // instance of the shader.
            if (!legacy && found != null && found.isSupported) { m.shader = found; return m; }
            // pick color/texture properties by what the bundled material actually has
            Color c = m.HasProperty("_BaseColor") ? m.GetColor("_BaseColor")
                    : m.HasProperty("_Color") ? m.GetColor("_Color") : Color.white;
            // URP property names are tried before built-in ones, so a material that already has
            // _BaseMap keeps that texture.
            Texture tex = m.HasProperty("_BaseMap") ? m.GetTexture("_BaseMap")
                         : m.HasProperty("_MainTex") ? m.GetTexture("_MainTex") : null;
            float metal = m.HasProperty("_Metallic") ? m.GetFloat("_Metallic") : 0f;
            // Smoothness defaults to 0.3 when neither property exists.
            float gloss = m.HasProperty("_Smoothness") ? m.GetFloat("_Smoothness")
                        : m.HasProperty("_Glossiness") ? m.GetFloat("_Glossiness") : 0.3f;
            // Emission is copied only when the _EMISSION keyword is on; otherwise the new material
            // gets black emission.
            Color emissive = m.IsKeywordEnabled("_EMISSION") && m.HasProperty("_EmissionColor")
                             ? m.GetColor("_EmissionColor") : Color.black;
            // A new material is built, so the original bundled material is left unchanged.
            var mat = Models.Material(c, null, gloss, metal, emissive, null);
            if (tex != null) mat.SetTexture("_BaseMap", tex);
            mat.name = m.name + " (URP)";
            Kit.Log($"bundle material '{m.name}' used {m.shader.name} -> converted to URP/Lit");
            return mat;
        }

        /// <summary>Load an animation clip by name.</summary>
        public AnimationClip Clip(string name) => Asset<AnimationClip>(name);

        /// <summary>Load a texture by name.</summary>
        public Texture2D Texture(string name) => Asset<Texture2D>(name);

        /// <summary>Load a sprite by name.</summary>
        public Sprite Sprite(string name) => Asset<Sprite>(name);
    }
}
