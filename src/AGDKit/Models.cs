/*
 * Builds visuals for mod content from code and loose files. Material copies one URP Lit base,
 * cached on first use from the Sword item's prefab, and restyles the copy; LoadObj and ParseMtl
 * turn OBJ and MTL files into a mesh object whose materials also come from Material.
 * WeaponRenderers and its hierarchy helpers pick out the drawn geometry of a donor prefab, which
 * Tint recolours and ReplaceVisual hides in favour of a new model. ModelBuilder and LoadObj both
 * park the objects they create under Kit.Templates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using UnityEngine;

namespace AGDKit
{
    /// <summary>
    /// Model and material construction. Materials are derived from the live game's URP Lit
    /// material, so they need no importing or baking.
    /// </summary>
    public static class Models
    {
        /// <summary>
        /// Shared base that every Material call copies; it is set once, on the first call, and
        /// reused after that.
        /// </summary>
        static Material _base;

        // ---- materials ----

        public static Material Material(Color color, string texture = null, float smoothness = 0.3f, float metallic = 0f,
                                        Color emission = default, string normalMap = null)
        {
            if (_base == null)
            {
                // The base is the material of the first renderer under the Sword item's prefab,
                // inactive ones included, whose shader is URP Lit; without that item or such a
                // renderer, a fresh Lit material is made from the shader.
                var sword = Kit.FindItem("Sword");
                var donor = sword != null
                    ? sword.prefab.GetComponentsInChildren<Renderer>(true).FirstOrDefault(x =>
                        x.sharedMaterial != null && x.sharedMaterial.shader.name == "Universal Render Pipeline/Lit")
                    : null;
                _base = donor != null ? donor.sharedMaterial : new Material(Shader.Find("Universal Render Pipeline/Lit"));
            }

            var mat = new Material(_base);
            // The name comes from the colour's RGB hex only, so two materials of the same colour
            // share a name.
            mat.name = "kit_" + ColorUtility.ToHtmlStringRGB(color);
            mat.SetTexture("_BaseMap", texture != null ? Art.Texture(texture) : null);
            mat.SetColor("_BaseColor", color);
            // Texture-driven metallic and smoothness inherited from the base are cleared and their
            // keywords turned off, so the metallic and smoothness arguments are the values the
            // shader uses.
            mat.SetTexture("_MetallicGlossMap", null);
            mat.DisableKeyword("_METALLICSPECGLOSSMAP");
            mat.SetFloat("_Metallic", metallic);
            mat.SetFloat("_Smoothness", smoothness);
            mat.DisableKeyword("_SMOOTHNESS_TEXTURE_ALBEDO_CHANNEL_A");
            if (normalMap != null)
            {
                // Normal maps are loaded as linear data, and the keyword is switched on together
                // with the texture so the shader samples it.
                mat.SetTexture("_BumpMap", Art.Texture(normalMap, linear: true));
                mat.EnableKeyword("_NORMALMAP");
            }
            else
            {
                mat.SetTexture("_BumpMap", null);
                mat.DisableKeyword("_NORMALMAP");
            }
            // The default emission is (0,0,0,0), whose largest component is 0, so emission stays
            // off unless a colour with some positive channel is passed.
            if (emission.maxColorComponent > 0f)
            {
                mat.EnableKeyword("_EMISSION");
                mat.SetColor("_EmissionColor", emission);
                mat.globalIlluminationFlags = MaterialGlobalIlluminationFlags.RealtimeEmissive;
            }
            return mat;
        }

        // ---- replacing a donor's geometry ----

        /// <summary>
        /// Every renderer that draws actual weapon geometry in a donor prefab: active in the
        /// hierarchy, not a ghost preview or aim indicator, and not under a debug marker.
        /// </summary>
        public static List<Renderer> WeaponRenderers(GameObject prefab)
        {
            // Debug targets are gathered once up front. Each renderer then has to pass four
            // filters: it is a mesh or skinned mesh renderer active under the root, none of its
            // materials has a shader name containing Ghost, no ancestor's name contains Aim
            // Indicator, and no ancestor is a debug target.
            var debug = DebugObjects(prefab);
            return prefab.GetComponentsInChildren<Renderer>(true)
                .Where(r => (r is MeshRenderer || r is SkinnedMeshRenderer) && ActiveInPrefab(r.transform, prefab.transform))
                .Where(r => !r.sharedMaterials.Any(m => m != null && m.shader != null && m.shader.name.Contains("Ghost")))
                .Where(r => !PathContains(r.transform, prefab.transform, "Aim Indicator"))
                .Where(r => !UnderAny(r.transform, prefab.transform, debug))
                .ToList();
        }

        /// <summary>
        /// Transforms the donor's own scripts reference through fields whose name contains
        /// "debug". Renderers anywhere in their subtree are excluded.
        /// </summary>
        public static HashSet<Transform> DebugObjects(GameObject prefab)
        {
            var found = new HashSet<Transform>();
            foreach (var mb in prefab.GetComponentsInChildren<MonoBehaviour>(true))
            {
                if (mb == null)
                    continue;
                // GetFields with DeclaredOnly returns only the fields each class itself declares,
                // so the loop climbs the base classes up to MonoBehaviour to reach the private
                // fields of parent classes too.
                for (var type = mb.GetType(); type != null && type != typeof(MonoBehaviour); type = type.BaseType)
                    foreach (var f in type.GetFields(BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
                    {
                        if (f.Name.IndexOf("debug", StringComparison.OrdinalIgnoreCase) < 0)
                            continue;
                        // Only fields holding a Transform or a GameObject count; for a GameObject
                        // its transform is stored, so every entry in the set is a Transform.
                        var v = f.GetValue(mb);
                        var tr = v as Transform;
                        var go = v as GameObject;
                        if (tr != null)
                            found.Add(tr);
                        else if (go != null)
                            found.Add(go.transform);
                    }
            }
            return found;
        }

        static bool ActiveInPrefab(Transform t, Transform root)
        {
            // Tests activeSelf on t and on each ancestor below the root; the root's own flag is
            // never checked, so an inactive prefab root does not hide its children here.
            for (; t != null && t != root; t = t.parent)
                if (!t.gameObject.activeSelf)
                    return false;
            return true;
        }

        static bool UnderAny(Transform t, Transform root, HashSet<Transform> set)
        {
            // Like ActiveInPrefab, this walks from t up to, but not including, the root, so a
            // match on the root itself never counts.
            for (; t != null && t != root; t = t.parent)
                if (set.Contains(t))
                    return true;
            return false;
        }

        static bool PathContains(Transform t, Transform root, string name)
        {
            for (; t != null && t != root; t = t.parent)
                if (t.name.Contains(name))
                    return true;
            return false;
        }

        /// <summary>
        /// Retint every renderer's materials with copies, keeping their textures.
        /// </summary>
        public static void Tint(IEnumerable<Renderer> renderers, Color tint)
        {
            foreach (var r in renderers)
            {
                // sharedMaterials returns a copy of the array, so the edited array is assigned
                // back at the end. Each slot gets its own material copy, which leaves the shared
                // originals untouched.
                var mats = r.sharedMaterials;
                for (int i = 0; i < mats.Length; i++)
                {
                    if (mats[i] == null)
                        continue;
                    var clone = new Material(mats[i]);
                    foreach (var prop in new[] { "_BaseColor", "_Color" })
                        if (clone.HasProperty(prop))
                            clone.SetColor(prop, clone.GetColor(prop) * tint);
                    mats[i] = clone;
                }
                r.sharedMaterials = mats;
            }
        }

        /// <summary>
        /// Switch a donor pickup's visuals for a new mesh.
        ///
        /// The donor's renderers are hidden and the model is hung on the largest of them (or its
        /// root bone), optionally scaled and rotated to span that renderer's mesh bounds. The
        /// collider and the root placement stay where the donor put them.
        /// </summary>
        public static void ReplaceVisual(GameObject prefab, GameObject model, bool fit)
        {
            var renderers = WeaponRenderers(prefab);
            // Renderers inside event-override variants are added even when inactive, so seasonal
            // art is hidden along with the regular geometry.
            var variants = SeasonalVariants(prefab);
            foreach (var v in variants)
                foreach (var r in v.GetComponentsInChildren<Renderer>(true))
                    if (r is MeshRenderer || r is SkinnedMeshRenderer)
                        if (!renderers.Contains(r))
                            renderers.Add(r);
            // With nothing to hide, the model is parented at the prefab root with its local
            // position, rotation and scale kept.
            if (renderers.Count == 0)
            {
                Kit.Warn("ReplaceVisual: no visible renderers on " + prefab.name);
                model.transform.SetParent(prefab.transform, false);
                return;
            }
            // Renderers are ranked by squared bounds diagonal times the product of the world scale
            // axes. A mesh of size (0.1, 1, 0.1) at scale 2 scores 1.02 × 8 = 8.16, and a renderer
            // without a mesh scores 0.
            var biggest = renderers.OrderByDescending(r =>
                MeshOf(r) == null ? 0f : MeshOf(r).bounds.size.sqrMagnitude * Lossy(r.transform)).First();
            // A skinned renderer's root bone is used when it has one, so the model follows that
            // bone.
            var host = biggest is SkinnedMeshRenderer s && s.rootBone != null ? s.rootBone : biggest.transform;
            // The target bounds are read here, before the loop below clears the meshes; if the
            // chosen renderer has no mesh, the target is a unit cube at the origin.
            var target = MeshOf(biggest) != null ? MeshOf(biggest).bounds : new Bounds(Vector3.zero, Vector3.one);
            foreach (var r in renderers)
            {
                // Besides disabling each renderer, the loop also clears its mesh, so enabling the
                // renderer again draws nothing.
                r.enabled = false;
                var mf = r.GetComponent<MeshFilter>();
                if (mf != null)
                    mf.sharedMesh = null;
                if (r is SkinnedMeshRenderer sr)
                    sr.sharedMesh = null;
            }
            // Parenting keeps the model's local position, rotation and scale, which now count
            // relative to the host.
            model.transform.SetParent(host, false);
            if (fit)
            {
                // The model's Y axis is laid along the donor mesh's longest axis and scaled to span it.
                var mb = LocalBounds(model);
                var size = target.size;
                var axis = size.x >= size.y && size.x >= size.z ? Vector3.right
                          : size.y >= size.z ? Vector3.up : Vector3.forward;
                // Example: a target size of (0.2, 1.5, 0.1) picks the Y axis with a span of 1.5. A
                // model 0.5 tall is scaled by 3, and its bounds centre, rotated and scaled the
                // same way, is subtracted so that this centre lands on the target's centre. Ties
                // favour X, then Y.
                var span = Mathf.Max(size.x, Mathf.Max(size.y, size.z));
                // The clamp keeps a flat or empty model from causing a division by zero.
                var blade = Mathf.Max(mb.size.y, 0.0001f);
                model.transform.localRotation = Quaternion.FromToRotation(Vector3.up, axis);
                model.transform.localScale = Vector3.one * (span / blade);
                var offset = model.transform.localRotation * (mb.center * (span / blade));
                model.transform.localPosition = target.center - offset;
            }
            Transform under = null;
            // If the host lies inside a variant, the model moves up to that variant's parent with
            // its world pose kept, so switching the variant on or off no longer switches the
            // model. With nested variants the last match in the list wins.
            foreach (var v in variants)
                if (host == v.transform || host.IsChildOf(v.transform))
                    under = v.transform;
            if (under != null)
                model.transform.SetParent(under.parent, true);
        }

        /// <summary>
        /// The GameObjects a donor's event override components can swap in, such as seasonal art.
        /// </summary>
        static List<GameObject> SeasonalVariants(GameObject root)
        {
            var result = new List<GameObject>();
            var seen = new HashSet<GameObject>();
            foreach (var oeo in root.GetComponentsInChildren<Core.GameObjectEventOverride>(true))
            {
                // The override list is read by reflection. Each element's value field, public or
                // not, is kept only when it holds a GameObject, and the set drops repeats across
                // components.
                var overrides = Reflect.Get<System.Collections.IList>(oeo, "overrides");
                if (overrides == null)
                    continue;
                foreach (var o in overrides)
                {
                    var vf = o.GetType().GetField("value", BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
                    var v = vf != null ? vf.GetValue(o) as GameObject : null;
                    if (v != null && seen.Add(v))
                        result.Add(v);
                }
            }
            return result;
        }

        /// <summary>
        /// Product of the three world scale axes, used as a volume factor when ranking renderer
        /// size.
        /// </summary>
        static float Lossy(Transform t)
        {
            var s = t.lossyScale;
            return s.x * s.y * s.z;
        }

        /// <summary>
        /// A skinned renderer holds its mesh itself; any other renderer reads it from a MeshFilter
        /// on the same object, and null means no mesh.
        /// </summary>
        static Mesh MeshOf(Renderer r)
        {
            var s = r as SkinnedMeshRenderer;
            if (s != null)
                return s.sharedMesh;
            var mf = r.GetComponent<MeshFilter>();
            return mf != null ? mf.sharedMesh : null;
        }

        /// <summary>The extent of all meshes under a root, in the root's own coordinates.</summary>
        public static Bounds LocalBounds(GameObject root)
        {
            bool hasPoint = false;
            Bounds result = default;
            // Each MeshFilter's transform is composed with the root's inverse, mapping mesh space
            // straight into root space, so the root's own position, rotation and scale don't
            // affect the result.
            var w2l = root.transform.worldToLocalMatrix;
            foreach (var mf in root.GetComponentsInChildren<MeshFilter>(true))
            {
                if (mf.sharedMesh == null)
                    continue;
                var l2l = w2l * mf.transform.localToWorldMatrix;
                var b = mf.sharedMesh.bounds;
                // Bits 0, 1 and 2 of i choose the sign on x, y and z, giving the eight corners of
                // the mesh box; i = 5 gives (+x, −y, +z). Transforming every corner keeps rotated
                // meshes fully enclosed.
                for (int i = 0; i < 8; i++)
                {
                    var c = b.center + Vector3.Scale(b.extents, new Vector3((i & 1) == 0 ? -1 : 1, (i & 2) == 0 ? -1 : 1, (i & 4) == 0 ? -1 : 1));
                    var p = l2l.MultiplyPoint3x4(c);
                    // The first corner seeds the box, so the box need not include the origin. With
                    // no meshes at all, the result is the default zero-size box at the origin.
                    if (!hasPoint)
                    {
                        result = new Bounds(p, Vector3.zero);
                        hasPoint = true;
                    }
                    else
                        result.Encapsulate(p);
                }
            }
            return result;
        }

        // ---- asset loading ----

        /// <summary>Parse a Wavefront OBJ into a template-parented mesh object with mtl materials.</summary>
        public static GameObject LoadObj(string relative, Dictionary<string, Material> materials = null)
        {
            var path = Kit.Asset(relative);
            var verts = new List<Vector3>();
            var uvs = new List<Vector2>();
            var norms = new List<Vector3>();
            var pvs = new List<Vector3>();
            var puvs = new List<Vector2>();
            var pns = new List<Vector3>();
            var subs = new List<KeyValuePair<string, List<int>>>();
            var map = new Dictionary<string, int>();
            string mtllib = null;
            List<int> cur = null;
            // Numbers are parsed with the invariant culture, so a decimal point reads the same
            // under any system locale.
            var ci = System.Globalization.CultureInfo.InvariantCulture;
            foreach (var raw in System.IO.File.ReadAllLines(path))
            {
                var line = raw.Trim();
                if (line.Length == 0 || line[0] == '#')
                    continue;
                var tok = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                switch (tok[0])
                {
                    // X of positions and normals is negated to turn OBJ's right-handed coordinates
                    // into Unity's left-handed ones; the winding is reversed below to keep faces
                    // pointing outward after the mirror.
                    case "v":  verts.Add(new Vector3(-float.Parse(tok[1], ci), float.Parse(tok[2], ci), float.Parse(tok[3], ci))); break;
                    case "vt": uvs.Add(new Vector2(float.Parse(tok[1], ci), float.Parse(tok[2], ci))); break;
                    case "vn": norms.Add(new Vector3(-float.Parse(tok[1], ci), float.Parse(tok[2], ci), float.Parse(tok[3], ci))); break;
                    // The name is everything after the seven characters of "mtllib ", so file
                    // names containing spaces stay whole.
                    case "mtllib": mtllib = line.Substring(7).Trim(); break;
                    case "usemtl":
                        cur = new List<int>();
                        subs.Add(new KeyValuePair<string, List<int>>(tok.Length > 1 ? tok[1] : "default", cur));
                        break;
                    case "f":
                        // Faces that appear before any usemtl go into a submesh named default.
                        if (cur == null)
                        {
                            cur = new List<int>();
                            subs.Add(new KeyValuePair<string, List<int>>("default", cur));
                        }
                        var idx = new List<int>();
                        for (int i = 1; i < tok.Length; i++)
                        {
                            int pi;
                            // Each distinct corner token, such as 3/1/2, becomes one output vertex
                            // and a repeated token reuses it; the same position with another UV or
                            // normal gets a new vertex.
                            if (!map.TryGetValue(tok[i], out pi))
                            {
                                var parts = tok[i].Split('/');
                                pvs.Add(verts[Ix(parts[0], verts.Count)]);
                                // Missing UV or normal parts give zero vectors.
                                puvs.Add(parts.Length > 1 && parts[1].Length > 0 ? uvs[Ix(parts[1], uvs.Count)] : Vector2.zero);
                                pns.Add(parts.Length > 2 && parts[2].Length > 0 ? norms[Ix(parts[2], norms.Count)] : Vector3.zero);
                                pi = pvs.Count - 1;
                                map[tok[i]] = pi;
                            }
                            idx.Add(pi);
                        }
                        // Polygons are fanned from the first corner with the order reversed:
                        // corners a b c d yield the triangles (a, c, b) and (a, d, c).
                        for (int i = 1; i + 1 < idx.Count; i++)
                        {
                            cur.Add(idx[0]);
                            cur.Add(idx[i + 1]);
                            cur.Add(idx[i]);
                        }
                        break;
                }
            }
            var mesh = new Mesh();
            mesh.name = System.IO.Path.GetFileNameWithoutExtension(path);
            // Above 65000 vertices the mesh switches to 32-bit indices, since 16-bit indices top
            // out at 65535.
            if (pvs.Count > 65000)
                mesh.indexFormat = UnityEngine.Rendering.IndexFormat.UInt32;
            mesh.SetVertices(pvs);
            mesh.SetUVs(0, puvs);
            mesh.subMeshCount = subs.Count;
            for (int i = 0; i < subs.Count; i++)
                mesh.SetTriangles(subs[i].Value, i);
            // When the file had any vn lines, the gathered normals are used, with zero for corners
            // that named none; otherwise normals are computed from the triangles.
            if (norms.Count > 0)
                mesh.SetNormals(pns);
            else
                mesh.RecalculateNormals();
            mesh.RecalculateTangents();
            mesh.RecalculateBounds();

            // The mtllib path is resolved relative to the OBJ file's folder.
            var mtls = mtllib != null ? ParseMtl(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(relative) ?? "", mtllib)) : new Dictionary<string, Material>();
            var go = new GameObject(mesh.name);
            go.transform.SetParent(Kit.Templates, false);
            go.AddComponent<MeshFilter>().sharedMesh = mesh;
            var mr = go.AddComponent<MeshRenderer>();
            // For each submesh, a material from the caller's dictionary wins, then one from the
            // MTL file, then a plain grey one.
            mr.sharedMaterials = subs.Select(s =>
                (materials != null && materials.TryGetValue(s.Key, out var ov)) ? ov :
                (mtls.TryGetValue(s.Key, out var mt) ? mt : Material(Color.gray))).ToArray();
            return go;
        }

        /// <summary>
        /// OBJ indices start at 1, and negative ones count back from the end of what has been read
        /// so far: "3" gives 2, and "-1" with 10 entries gives 9.
        /// </summary>
        static int Ix(string s, int count)
        {
            var i = int.Parse(s);
            return i >= 0 ? i - 1 : count + i;
        }

        static Dictionary<string, Material> ParseMtl(string relative)
        {
            var result = new Dictionary<string, Material>();
            var path = Kit.Asset(relative);
            if (!System.IO.File.Exists(path))
                return result;
            var ci = System.Globalization.CultureInfo.InvariantCulture;
            string name = null;
            Color kd = Color.white, ke = Color.black;
            string map = null;
            // Each block starts from white diffuse, no emission, no texture, metallic 0 and
            // roughness 0.7; roughness becomes smoothness 1 − 0.7 = 0.3.
            float pm = 0f, pr = 0.7f;
            // flush stores the material being read. It runs at each newmtl and once after the last
            // line, because a block ends only where the next one begins or the file ends; a
            // repeated name overwrites the earlier material.
            Action flush = () =>
            {
                if (name != null)
                    result[name] = Material(kd, map, 1f - pr, pm, ke);
            };
            foreach (var raw in System.IO.File.ReadAllLines(path))
            {
                var tok = raw.Trim().Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (tok.Length == 0)
                    continue;
                switch (tok[0])
                {
                    case "newmtl": flush(); name = tok[1]; kd = Color.white; ke = Color.black; map = null; pm = 0f; pr = 0.7f; break;
                    case "Kd": kd = new Color(float.Parse(tok[1], ci), float.Parse(tok[2], ci), float.Parse(tok[3], ci)); break;
                    case "Ke": ke = new Color(float.Parse(tok[1], ci), float.Parse(tok[2], ci), float.Parse(tok[3], ci)); break;
                    case "Pm": pm = float.Parse(tok[1], ci); break;
                    case "Pr": pr = float.Parse(tok[1], ci); break;
                    // The last token is taken as the file name, so options written before it are
                    // skipped; the path is made relative to the MTL file's folder and uses forward
                    // slashes.
                    case "map_Kd": map = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(relative) ?? "", tok[tok.Length - 1]).Replace('\\', '/'); break;
                }
            }
            flush();
            return result;
        }
    }

    /// <summary>Build models off one shared root from primitives and meshes.</summary>
    public class ModelBuilder
    {
        /// <summary>
        /// Root is created under Kit.Templates by the constructor, and each added part goes under
        /// it unless another parent is given.
        /// </summary>
        public readonly GameObject Root;

        public ModelBuilder(string name)
        {
            Root = new GameObject(name);
            Root.transform.SetParent(Kit.Templates, false);
        }

        public Transform Add(PrimitiveType type, Material mat, Vector3 position, Vector3 scale, Vector3 euler = default, Transform parent = null)
        {
            var go = GameObject.CreatePrimitive(type);
            // The primitive's collider is destroyed at once, so built models carry no colliders.
            UnityEngine.Object.DestroyImmediate(go.GetComponent<Collider>());
            go.transform.SetParent(parent ?? Root.transform, false);
            go.transform.localPosition = position;
            go.transform.localEulerAngles = euler;
            go.transform.localScale = scale;
            go.GetComponent<Renderer>().sharedMaterial = mat;
            return go.transform;
        }

        public Transform Box(Material m, Vector3 pos, Vector3 size, Vector3 euler = default) =>
            Add(PrimitiveType.Cube, m, pos, size, euler);
        public Transform Cylinder(Material m, Vector3 pos, float height, float diameter, Vector3 euler = default) =>
            Add(PrimitiveType.Cylinder, m, pos, new Vector3(diameter, height * 0.5f, diameter), euler);
        public Transform Sphere(Material m, Vector3 pos, float diameter) =>
            Add(PrimitiveType.Sphere, m, pos, Vector3.one * diameter);
        public Transform Ellipsoid(Material m, Vector3 pos, Vector3 size, Vector3 euler = default) =>
            Add(PrimitiveType.Sphere, m, pos, size, euler);
        /// <summary>
        /// The capsule primitive is also two units tall, hence the same halving.
        /// </summary>
        public Transform Capsule(Material m, Vector3 pos, float height, float diameter, Vector3 euler = default) =>
            Add(PrimitiveType.Capsule, m, pos, new Vector3(diameter, height * 0.5f, diameter), euler);

        public Transform Mesh(GameObject meshObject, Vector3 position, Vector3 scale, Vector3 euler = default)
        {
            // The object moves under Root whatever its previous parent, and its local values are
            // then overwritten.
            meshObject.transform.SetParent(Root.transform, false);
            meshObject.transform.localPosition = position;
            meshObject.transform.localEulerAngles = euler;
            meshObject.transform.localScale = scale;
            return meshObject.transform;
        }

        /// <summary>
        /// Returns the same Root every time; nothing is copied.
        /// </summary>
        public GameObject Build() => Root;
    }
}
