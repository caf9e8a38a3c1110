// Stand-in for the Unity Localization package's components on menu texts: on enable they write their string into the
// object's text, which is why a copied menu button must lose them before it gets a label of its own.
using TMPro;

namespace UnityEngine.Localization.Components
{
    public class LocalizeStringEvent : MonoBehaviour
    {
        public string StringReference = "";
        void OnEnable() { var t = GetComponent<TMP_Text>(); if (t != null) t.text = StringReference; }
    }
}

namespace UnityEngine.Localization.PropertyVariants
{
    public class GameObjectLocalizer : MonoBehaviour
    {
        public string Text = "";
        void OnEnable() { foreach (var t in GetComponentsInChildren<TMP_Text>(true)) t.text = Text; }
    }
}
