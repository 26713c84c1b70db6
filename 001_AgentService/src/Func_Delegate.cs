/*
 * Declares a global Func that takes three inputs and a fourth passed by ref.
 */
using System;

internal delegate TResult Func<T1, T2, T3, T4, TResult>(T1 p0, T2 p1, T3 p2, ref T4 p3);
