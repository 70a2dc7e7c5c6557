/*
 * Represents a named link target whose properties go through SetProperty from ViewModelBase, so
 * bound views can follow changes to DisplayName, LinkTarget and IsOpened.
 */
using Aufgaben.Base;
using Aufgaben.ViewModel;
using System;

namespace Aufgaben.Model
{
    public class Link : ViewModelBase
    {
        private string _displayName = string.Empty;
        private string _linkTarget = string.Empty;
        private bool _isOpened;

        public string DisplayName
        {
            get => _displayName;
            set => SetProperty(ref _displayName, value);
        }

        public bool IsOpened
        {
            get => _isOpened; set => SetProperty(ref _isOpened, value);
        }

        public string LinkTarget
        {
            get => _linkTarget;
            set => SetProperty(ref _linkTarget, value);
        }

        // --- Hilfsfunktionen ---

        public Link Clone()
        {
            // The copy takes only DisplayName and LinkTarget; IsOpened on the clone starts as
            // false.
            return new Link
            {
                DisplayName = this.DisplayName,
                LinkTarget = this.LinkTarget
            };
        }

        public override string ToString()
        {
            return $"{this.DisplayName} -> {this.LinkTarget}";
        }

        public void UpdateFrom(Link other)
        {
            // Null input throws instead of leaving the link unchanged.
            if (other == null)
                throw new ArgumentNullException(nameof(other), "Der andere Link darf nicht null sein.");

            // Both values go through the setters, so each changed property raises its own
            // notification; IsOpened keeps its current value.
            this.DisplayName = other.DisplayName;
            this.LinkTarget = other.LinkTarget;
        }
    }
}
