CREATE TABLE @(name) (
<#columns>@(name) @(properties),</#columns>
);
