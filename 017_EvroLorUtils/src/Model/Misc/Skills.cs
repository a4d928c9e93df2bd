using System;
using System.Collections.Generic;

namespace EvroLor.Utils
{
    /// <summary>A skill of a user: its value (Percent) and how much of it must stay available.</summary>
    [Serializable]
    public class Skill
    {
        public int ID { get; set; }
        public string Name { get; set; } = string.Empty;
        public SkillCategory Category { get; set; } = new SkillCategory();

        /// <summary>The user's value for the skill (skillValue).</summary>
        public int Percent { get; set; }

        /// <summary>Percent was changed since the skill was loaded.</summary>
        public bool IsPercentChanged { get; set; }

        public bool Active { get; set; }

        /// <summary>Sum of the present users' values that must not be undercut.</summary>
        public int Availability { get; set; }
    }

    [Serializable]
    public class SkillList : List<Skill>
    {
    }

    /// <summary>Group of skills; ID 0 is "no category".</summary>
    [Serializable]
    public class SkillCategory
    {
        public int ID { get; set; }
        public string Name { get; set; } = string.Empty;
    }

    [Serializable]
    public class SkillCategoryList : List<SkillCategory>
    {
    }
}
