/*
 * Case-folds text and then applies NFKC, so case and compatibility variants such as ligatures
 * compare equal.
 */
using System.Text;
using Icu;

namespace PolicyEngine.Indexing
{
    public class IcuStringNormaliser
    {
        public static string Normalise(string text)
        {
            return Normalizer2.Normalize(UString.FoldCase(text, UString.FoldCaseOption.Default), NormalizationForm.FormKC);
        }
    }
}
